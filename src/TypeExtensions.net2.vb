''' <summary>
''' Module providing the reflection-only search behind TypeExtensions.FindImplementingTypes.
''' </summary>
''' <remarks></remarks>
Public Module TypeExtensions_net2

    ''' <summary>
    ''' Attempts to find all public implementors of a given type within a given set of source directories.
    ''' </summary>
    ''' <param name="_this">The type which any located types must derive from.</param>
    ''' <param name="SourceDirectories">The  set of directories to browse.</param>
    ''' <returns>A list of Candidate Types, each once.</returns>
    ''' <remarks>
    '''   * Each *.dll and *.exe file is loaded reflection-only; a file which fails to load is passed over.
    '''   * Dependencies are resolved by full name while the search runs; a type whose dependencies
    '''     still can't be resolved is passed over.
    '''   * A reflection-only type is never the same Type object as _this, so it is matched by full name.
    ''' </remarks>
    Public Function FindImplementingTypes(_this As Type, _
                                          SourceDirectories As List(Of IO.DirectoryInfo)) As List(Of Type)

        Dim Files As New List(Of IO.FileInfo)
        For Each SourceDirectory As IO.DirectoryInfo In SourceDirectories
            If SourceDirectory.Exists Then
                Files.AddRange(SourceDirectory.GetFiles("*.dll"))
                Files.AddRange(SourceDirectory.GetFiles("*.exe"))
            End If
        Next

        Dim Result As New List(Of Type)
        Dim Resolver As ResolveEventHandler = Function(Sender As Object, Args As ResolveEventArgs) ResolveDependency(Args.Name, Files)
        AddHandler AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve, Resolver
        Try
            For Each File As IO.FileInfo In Files
                Dim Candidates() As Type
                Try
                    Candidates = Reflection.Assembly.ReflectionOnlyLoadFrom(File.FullName).GetTypes()
                Catch ex As Reflection.ReflectionTypeLoadException
                    ' Types whose dependencies can't be resolved come back as Nothing.
                    Candidates = ex.Types
                Catch ex As Exception
                    ' Not a .NET assembly, or it failed to load.
                    Continue For
                End Try
                For Each Candidate As Type In Candidates
                    If Candidate IsNot Nothing AndAlso _
                       Not Result.Any(Function(t) t.AssemblyQualifiedName = Candidate.AssemblyQualifiedName) AndAlso _
                       IsImplementor(Candidate, _this) Then
                        Result.Add(Candidate)
                    End If
                Next
            Next
        Finally
            RemoveHandler AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve, Resolver
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Determines whether the given candidate is a public, concrete class other than _this which
    ''' derives from or implements _this, matched by full name.
    ''' </summary>
    Private Function IsImplementor(Candidate As Type, _this As Type) As Boolean
        Try
            If Not (Candidate.IsClass AndAlso Candidate.IsVisible AndAlso Not Candidate.IsAbstract) OrElse _
               Candidate.FullName = _this.FullName Then
                Return False
            End If
            Dim Base As Type = Candidate.BaseType
            While Base IsNot Nothing
                If Base.FullName = _this.FullName Then Return True
                Base = Base.BaseType
            End While
            Return Candidate.GetInterfaces().Any(Function(i) i.FullName = _this.FullName)
        Catch ex As Exception
            ' A dependency of the candidate could not be resolved.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves a dependency of a reflection-only assembly by its full name: from the assemblies
    ''' already loaded reflection-only, from the framework, or from one of the given files.
    ''' </summary>
    Private Function ResolveDependency(Name As String, Files As List(Of IO.FileInfo)) As Reflection.Assembly
        For Each Loaded As Reflection.Assembly In AppDomain.CurrentDomain.ReflectionOnlyGetAssemblies()
            If Loaded.FullName = Name Then Return Loaded
        Next
        Try
            Return Reflection.Assembly.ReflectionOnlyLoad(Name)
        Catch ex As Exception
            ' Not part of the framework: look among the given files.
        End Try
        For Each File As IO.FileInfo In Files
            Try
                If Reflection.AssemblyName.GetAssemblyName(File.FullName).FullName = Name Then
                    Return Reflection.Assembly.ReflectionOnlyLoadFrom(File.FullName)
                End If
            Catch ex As Exception
                ' Not a .NET assembly: pass it over.
            End Try
        Next
        Return Nothing
    End Function

End Module
