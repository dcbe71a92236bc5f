Imports System.Runtime.CompilerServices
Imports System.Collections.Generic
Imports System.Linq
#Disable Warning IDE1006 ' Naming Styles
''' <summary>
''' Extension class providing helper methods for dealing with types.
''' </summary>
''' <remarks></remarks>
Public Module TypeExtensions

    ''' <summary>
    ''' Determines if the given type is a Numeric Type. That is, Int16 - Int64,
    ''' signed/unsigned, Single or Double, plus nullables of each of those, as well.
    ''' </summary>
    ''' <param name="t">The type to test.</param>
    ''' <returns>True if the given type is Numeric, including nullable numeric types.</returns>
    ''' <remarks></remarks>
    <Extension()> _
    Function IsNumeric(t As Type) As Boolean
        Dim result As Boolean = False
        ' A Nothing type returns False instead of throwing.
        If t IsNot Nothing Then
            Dim tc As TypeCode = System.Type.GetTypeCode(t)
            If tc = TypeCode.Object Then
                ' Nullable types report TypeCode.Object, so the underlying type is unwrapped and
                ' checked the same way. Integer? is numeric, while other Object types stay False.
                If (t.IsGenericType AndAlso t.GetGenericTypeDefinition Is GetType(Nullable(Of ))) Then
                    result = IsNumeric(Nullable.GetUnderlyingType(t))
                End If
            Else
                ' Byte and Decimal count as numeric. Char, Boolean, DateTime and String do not.
                Dim TypeCodes() As TypeCode = {TypeCode.Byte, _
                                               TypeCode.Decimal, _
                                               TypeCode.Double, _
                                               TypeCode.Int16, _
                                               TypeCode.Int32, _
                                               TypeCode.Int64, _
                                               TypeCode.SByte, _
                                               TypeCode.Single, _
                                               TypeCode.UInt16, _
                                               TypeCode.UInt32, _
                                               TypeCode.UInt64}
                result = TypeCodes.Contains(tc)
            End If
        End If
        Return result
    End Function


    ''' <summary>
    ''' Attempts to provide a way to determine whether or not a given type is convertible from
    ''' an instance of the other specified type.
    ''' </summary>
    ''' <param name="_this"></param>
    ''' <param name="Other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()> _
    Function IsConvertableFrom(_this As Type, Other As Type) As Boolean
        ' A Nothing _this throws here, whereas a Nothing Other gives False from IsAssignableFrom
        ' and then fails IsNumeric.
        Dim result As Boolean = _this.IsAssignableFrom(Other)
        ' Only Double accepts other numeric types as a target. Int32 from Int64 stays False, while
        ' Double from Decimal or from Integer? gives True. And does not short-circuit, so both
        ' IsNumeric calls always run.
        If (Not result) And _
           IsNumeric(_this) And _
           IsNumeric(Other) Then
            If _this Is GetType(Double) Then
                result = IsNumeric(Other)
            End If
        End If
        Return result
    End Function


    ''' <summary>
    ''' Attempts to find all public implementors of a given type within a given set of source directories.
    ''' </summary>
    ''' <param name="_this">The type which any located types must derive from.</param>
    ''' <param name="SourceDirectories">The  set of directories to browse.</param>
    ''' <returns>A list of Candidate Types. Certain conditions apply - see remarks.</returns>
    ''' <remarks>
    '''   * This method uses reflection only loading. This is both faster and more secure than 
    '''     standard loading, but the conditions below should equally be considered a reflection-only
    '''     limitation. Please consider using a LoadContext to bridge the gap.
    '''   * ReflectionOnly Loading does not automatically load dependencies, so if any load fails, it will
    '''     almost certainly be due to a missing dependency. To work around this, we return in the list
    '''     of Candidate Types only types which can be matched by their full name to the given list of source
    '''     directories.
    ''' </remarks>
    <Extension()> _
    Public Function FindImplementingTypes(_this As Type, _
                                          SourceDirectories As List(Of IO.DirectoryInfo)) As List(Of Type)

        ' The search itself lives in TypeExtensions_net2, and every overload here funnels into
        ' this call.
        Return TypeExtensions_net2.FindImplementingTypes(_this, SourceDirectories)

    End Function

    ''' <summary>
    ''' Attempts to find all public implementors of a given type within a given Source Directory. Optionally,
    ''' the folder containing the assembly in which the source type is located can be included in the
    ''' search.
    ''' </summary>
    ''' <param name="_this">The type to locate implementors of.</param>
    ''' <param name="SourceDirectory">The directory in which to look for candidate types.</param>
    ''' <param name="AlsoSearchTypeLocation">True if the superclass's base folder should also be searched.</param>
    ''' <returns>A collection of candidate types.</returns>
    ''' <remarks>
    '''     * This method uses reflection only loading. This is both faster and more secure than 
    '''     standard loading, but the conditions below should equally be considered a reflection-only
    '''     limitation. Please consider using a LoadContext to bridge the gap.
    '''   * ReflectionOnly Loading does not automatically load dependencies, so if any load fails, it will
    '''     almost certainly be due to a missing dependency. To work around this, we return in the list
    '''     of Candidate Types only types which can be by full name matched to the given list of source
    '''     directories.
    ''' </remarks>
    <Extension()> _
    Public Function FindImplementingTypes(_this As Type, _
                                          SourceDirectory As IO.DirectoryInfo, _
                                          Optional AlsoSearchTypeLocation As Boolean = False) As List(Of Type)

        ' Firstly, add the required directory to search.
        Dim SourceDirectories As New List(Of IO.DirectoryInfo)({SourceDirectory})

        ' Secondly, get the source type's directory...
        Dim TypeDirectory As New IO.DirectoryInfo(System.IO.Path.GetDirectoryName(_this.Assembly.Location))

        ' ...and if requested, add it:
        If AlsoSearchTypeLocation And (Not (TypeDirectory.FullName.Equals(SourceDirectory.FullName, StringComparison.CurrentCultureIgnoreCase))) Then
            ' The assembly's folder is added only when requested and when its path differs,
            ' ignoring case, from SourceDirectory, so the same folder is never searched twice.
            SourceDirectories.Add(TypeDirectory)
        End If

        ' Then perform the directories-list version of FindImplementingTypes.
        Return FindImplementingTypes(_this, SourceDirectories)

    End Function

    ''' <summary>
    ''' Attempts to find all public implementors of a given type within a given set of source directory.
    ''' </summary>
    ''' <param name="_this">The type which any located types must derive from.</param>
    ''' <param name="SourceDirectoryPath">The directory in which to search for types.</param>
    ''' <returns>A collection of Located Types.</returns>
    ''' <remarks>
    '''   * This method uses reflection only loading. This is both faster and more secure than 
    '''     standard loading, but the conditions below should equally be considered a reflection-only
    '''     limitation. Please consider using a LoadContext to bridge the gap.
    '''   * ReflectionOnly Loading does not automatically load dependencies, so if any load fails, it will
    '''     almost certainly be due to a missing dependency. To work around this, we return in the list
    '''     of Candidate Types only types which can be matched by their full name to the given list of source
    '''     directories.
    ''' </remarks>
    <Extension()> _
    Public Function FindImplementingTypes(_this As Type, _
                                          SourceDirectoryPath As String) As List(Of Type)
        ' DirectoryInfo resolves a relative path against the current directory.
        Return FindImplementingTypes(_this, {New IO.DirectoryInfo(SourceDirectoryPath)}.ToList)
    End Function

End Module
#Enable Warning IDE1006 ' Naming Styles
