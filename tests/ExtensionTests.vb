''' <summary>
''' Checks the TimeSpan and Type extensions against fixed expected values: friendly time strings,
''' numeric-type detection, convertibility and the folder search for implementing types. The
''' constructor sets the invariant culture first, so expected strings that use a dot as the decimal
''' separator hold on any machine. The search tests use the test assembly's own folder, where
''' TestWorker and ReaderWriterLockAcquirer are public concrete implementors, and a temporary folder
''' whose non-assembly file must be passed over.
''' </summary>
Public Class ExtensionTests

    Sub New()
        Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    <Fact>
    Sub ToFriendlyStringPicksTheUnitAndPrecision()
        Assert.Equal("1.5h", TimeSpan.FromMinutes(90).ToFriendlyString())
        ' A precision of 2 gives two decimals, 1.50h, where the default gives one, as in 1.5h
        ' above.
        Assert.Equal("1.50h", TimeSpan.FromMinutes(90).ToFriendlyString(2))
        ' 36 hours moves up to days, as 1.5d, while 30 seconds stays in seconds and keeps its one
        ' decimal, as 30.0s.
        Assert.Equal("1.5d", TimeSpan.FromHours(36).ToFriendlyString())
        Assert.Equal("1.5m", TimeSpan.FromSeconds(90).ToFriendlyString())
        Assert.Equal("30.0s", TimeSpan.FromSeconds(30).ToFriendlyString())
    End Sub

    <Fact>
    Sub IsNumericTakesNumericAndNullableTypes()
        Assert.True(GetType(Integer).IsNumeric())
        Assert.True(GetType(Decimal?).IsNumeric())
        Assert.False(GetType(String).IsNumeric())
        Assert.False(GetType(Char).IsNumeric())
        ' Called as a plain function, Nothing is expected to give False rather than throw.
        Assert.False(TypeExtensions.IsNumeric(Nothing))
    End Sub

    <Fact>
    Sub IsConvertableFromTakesAssignableTypesAndNumericsToDouble()
        Assert.True(GetType(IDisposable).IsConvertableFrom(GetType(ReaderWriterLockAcquirer)))
        Assert.True(GetType(Double).IsConvertableFrom(GetType(Decimal)))
        Assert.False(GetType(Integer).IsConvertableFrom(GetType(Long)))
    End Sub

    Private ReadOnly OwnFolder As String = IO.Path.GetDirectoryName(GetType(TestWorker).Assembly.Location)

    <Fact>
    Sub FindImplementingTypesFindsPublicConcreteSubclasses()
        Dim Found = GetType(QueueProcessingWorker).FindImplementingTypes(OwnFolder)
        Assert.Contains(GetType(TestWorker).FullName, Found.Select(Function(t) t.FullName))
        Assert.DoesNotContain(Found, Function(t) t.IsAbstract)
    End Sub

    <Fact>
    Sub FindImplementingTypesFindsInterfaceImplementorsButNoMustInheritClass()
        Dim Found = GetType(IDisposable).FindImplementingTypes(OwnFolder).Select(Function(t) t.FullName).ToList()
        Assert.Contains(GetType(ReaderWriterLockAcquirer).FullName, Found)
        ' LockAcquirer implements IDisposable but is MustInherit, so it must be left out.
        Assert.DoesNotContain(GetType(LockAcquirer).FullName, Found)
    End Sub

    <Fact>
    Sub FindImplementingTypesPassesOverNonAssembliesAndMissingFolders()
        Dim Folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()))
        Try
            IO.File.WriteAllText(IO.Path.Combine(Folder.FullName, "text.dll"), "no assembly")
            Assert.Empty(GetType(QueueProcessingWorker).FindImplementingTypes(Folder.FullName))
            Assert.Empty(GetType(QueueProcessingWorker).FindImplementingTypes(IO.Path.Combine(Folder.FullName, "missing")))
            ' Unlike the string call on this same folder, which must come back empty, this call is
            ' expected to find TestWorker.
            Dim Found = GetType(QueueProcessingWorker).FindImplementingTypes(Folder, True)
            Assert.Contains(GetType(TestWorker).FullName, Found.Select(Function(t) t.FullName))
        Finally
            Folder.Delete(True)
        End Try
    End Sub

End Class
