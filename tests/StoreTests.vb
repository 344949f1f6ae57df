Imports System.Drawing
Imports System.Text.RegularExpressions

' The settings store (lib_database, saved on dispose) and the caches built on CacheBase give back,
' after a save and a fresh load of their file, what was put in.
Public Class StoreTests

    Private Shared Function Reopen(db As lib_database, name As String) As lib_database
        DirectCast(db, IDisposable).Dispose()
        Return New lib_database(name, False)
    End Function

    ' Main sets the invariant culture helpers first; Run then finds the data folder.
    Private Shared Function Fresh(name As String) As lib_database
        GraphicsResources.InitializeCultureInfo() : NameHelper.F1()
        File.Delete(NameHelper.F5 & name & ".dat")
        Return New lib_database(name, False)
    End Function

    <Fact>
    Public Sub EveryScalarTypeComesBackAfterSaveAndReload()
        Dim db As lib_database = Fresh("st1")
        db.SetValue(Of Boolean)("bo", True)
        db.SetValue(Of Byte)("by", 200)
        db.SetValue(Of Short)("i16", -12345)
        db.SetValue(Of Integer)("i32", -123456789)
        db.SetValue(Of Long)("i64", -1234567890123L)
        db.SetValue(Of UShort)("u16", 65000US)
        db.SetValue(Of UInteger)("u32", 4000000000UI)
        db.SetValue(Of ULong)("u64", 18000000000000000000UL)
        db.SetValue(Of Single)("sg", 1.5F)
        db.SetValue(Of Double)("db", Math.PI)
        db.SetValue(Of String)("s", "text ü")
        db.SetValue(Of String)("e", "")
        db.SetValue(Of Rectangle)("r", New Rectangle(-5, 6, 700, 800))
        db.SetValue(Of Regex)("rx", New Regex("^a.*b$"))
        db.SetValue(Of MatchRule)("m0", New MatchRule(1, "C:\a", "", 79200, 21600))
        db.SetValue(Of MatchRule)("m1", New MatchRule(2, "C:\a", "C:\b", New Regex("\.txt$")))
        db.SetValue(Of MatchRule)("m2", New MatchRule(3, "C:\a", "C:\b", CByte(9)))
        db.SetValue(Of LookupKey)("lk", New LookupKey("label", 1, -2, 3, 4))
        ' The "shown only once" message of Sys.vb: True on the first call only, across restarts.
        Assert.True(db.SetIfChanged(Of Boolean)("pwd", True, False))
        db = Reopen(db, "st1")
        Assert.False(db.SetIfChanged(Of Boolean)("pwd", True, False))
        Assert.True(db.GetOrDefault(Of Boolean)("bo", False))
        Assert.Equal(CByte(200), db.GetOrDefault(Of Byte)("by", 0))
        Assert.Equal(CShort(-12345), db.GetOrDefault(Of Short)("i16", 0))
        Assert.Equal(-123456789, db.GetOrDefault(Of Integer)("i32", 0))
        Assert.Equal(-1234567890123L, db.GetOrDefault(Of Long)("i64", 0))
        Assert.Equal(65000US, db.GetOrDefault(Of UShort)("u16", 0))
        Assert.Equal(4000000000UI, db.GetOrDefault(Of UInteger)("u32", 0))
        Assert.Equal(18000000000000000000UL, db.GetOrDefault(Of ULong)("u64", 0))
        Assert.Equal(1.5F, db.GetOrDefault(Of Single)("sg", 0))
        Assert.Equal(Math.PI, db.GetOrDefault(Of Double)("db", 0))
        Assert.Equal("text ü", db.GetOrDefault(Of String)("s", Nothing))
        Assert.Equal("", db.GetOrDefault(Of String)("e", Nothing))
        Assert.Equal(New Rectangle(-5, 6, 700, 800), db.GetOrDefault(Of Rectangle)("r", Rectangle.Empty))
        Assert.Equal("^a.*b$", db.GetOrDefault(Of Regex)("rx", Nothing)?.ToString())
        Assert.True(New MatchRule(1, "C:\a", "", 79200, 21600) = db.GetOrDefault(Of MatchRule)("m0", Nothing))
        Assert.True(New MatchRule(2, "C:\a", "C:\b", New Regex("\.txt$")) = db.GetOrDefault(Of MatchRule)("m1", Nothing))
        Assert.True(New MatchRule(3, "C:\a", "C:\b", CByte(9)) = db.GetOrDefault(Of MatchRule)("m2", Nothing))
        Assert.True(New LookupKey("label", 1, -2, 3, 4) = db.GetOrDefault(Of LookupKey)("lk", Nothing))
        DirectCast(db, IDisposable).Dispose()
    End Sub

    <Fact>
    Public Sub ArraysComeBackInOrderEmptyAndLong()
        Dim db As lib_database = Fresh("st2")
        Dim longInts(299) As Integer, longStrings(299) As String, longBytes(299) As Byte
        For i As Integer = 0 To 299
            longInts(i) = i * 7 - 1000 : longStrings(i) = "s" & i : longBytes(i) = CByte(i And 255)
        Next
        db.SetValue("bo", New Boolean() {True, False, False})
        db.SetValue("by", New Byte() {1, 2, 3})
        db.SetValue("i16", New Short() {-1, 2, 3})
        db.SetValue("i32", New Integer() {-1, 2, 3})
        db.SetValue("i64", New Long() {-1, 2, 3})
        db.SetValue("u16", New UShort() {1, 2, 3})
        db.SetValue("u32", New UInteger() {1, 2, 3})
        db.SetValue("u64", New ULong() {1, 2, 3})
        db.SetValue("sg", New Single() {0.5F, 1.5F})
        db.SetValue("db", New Double() {0.25, 2.5})
        db.SetValue("s", New String() {"a", "", "c"})
        db.SetValue("r", New Rectangle() {New Rectangle(1, 2, 3, 4), New Rectangle(5, 6, 7, 8)})
        db.SetValue("ei", New Integer() {})
        db.SetValue("es", New String() {})
        db.SetValue("eb", New Byte() {})
        db.SetValue("li", longInts)
        db.SetValue("ls", longStrings)
        db.SetValue("lb", longBytes)
        db.SetValue("after", True)
        db = Reopen(db, "st2")
        Assert.Equal(New Boolean() {True, False, False}, db.GetOrDefault(Of Boolean())("bo", Nothing))
        Assert.Equal(New Byte() {1, 2, 3}, db.GetOrDefault(Of Byte())("by", Nothing))
        Assert.Equal(New Short() {-1, 2, 3}, db.GetOrDefault(Of Short())("i16", Nothing))
        Assert.Equal(New Integer() {-1, 2, 3}, db.GetOrDefault(Of Integer())("i32", Nothing))
        Assert.Equal(New Long() {-1, 2, 3}, db.GetOrDefault(Of Long())("i64", Nothing))
        Assert.Equal(New UShort() {1, 2, 3}, db.GetOrDefault(Of UShort())("u16", Nothing))
        Assert.Equal(New UInteger() {1, 2, 3}, db.GetOrDefault(Of UInteger())("u32", Nothing))
        Assert.Equal(New ULong() {1, 2, 3}, db.GetOrDefault(Of ULong())("u64", Nothing))
        Assert.Equal(New Single() {0.5F, 1.5F}, db.GetOrDefault(Of Single())("sg", Nothing))
        Assert.Equal(New Double() {0.25, 2.5}, db.GetOrDefault(Of Double())("db", Nothing))
        Assert.Equal(New String() {"a", "", "c"}, db.GetOrDefault(Of String())("s", Nothing))
        Assert.Equal(New Rectangle() {New Rectangle(1, 2, 3, 4), New Rectangle(5, 6, 7, 8)}, db.GetOrDefault(Of Rectangle())("r", Nothing))
        Assert.Empty(db.GetOrDefault(Of Integer())("ei", Nothing))
        Assert.Empty(db.GetOrDefault(Of String())("es", Nothing))
        Assert.Empty(db.GetOrDefault(Of Byte())("eb", Nothing))
        Assert.Equal(longInts, db.GetOrDefault(Of Integer())("li", Nothing))
        Assert.Equal(longStrings, db.GetOrDefault(Of String())("ls", Nothing))
        Assert.Equal(longBytes, db.GetOrDefault(Of Byte())("lb", Nothing))
        Assert.True(db.GetOrDefault(Of Boolean)("after", False))
        DirectCast(db, IDisposable).Dispose()
    End Sub

    ' A place window keeps its recent monitors as a ShiftList; the other entries must save with it.
    <Fact>
    Public Sub ShiftListComesBackAndDoesNotStopTheSave()
        Dim db As lib_database = Fresh("st3")
        Dim recent As New ShiftList(Of String)()
        recent.Add("\\.\DISPLAY1") : recent.Add("\\.\DISPLAY2")
        db.SetValue(Of ShiftList(Of String))("wp", recent)
        db.SetValue(Of Boolean)("nl3", True)
        db = Reopen(db, "st3")
        Assert.True(db.GetOrDefault(Of Boolean)("nl3", False))
        Assert.Equal(New String() {"\\.\DISPLAY1", "\\.\DISPLAY2"}, db.GetOrDefault(Of ShiftList(Of String))("wp", Nothing)?.ToArray())
        DirectCast(db, IDisposable).Dispose()
    End Sub

    ' Older files are text: "key|value" lines, values parsed into Boolean, numbers and rectangles.
    <Fact>
    Public Sub PipeTextFileLoadsItsValues()
        GraphicsResources.InitializeCultureInfo() : NameHelper.F1()
        File.WriteAllText(NameHelper.F5 & "st4.dat", "flag|TRUE" & vbCrLf & "off|false" & vbCrLf & "n|300" & vbCrLf & "r|10,20,30,40" & vbCrLf & "t|xx,y,z,w,v" & vbCrLf)
        Dim db As New lib_database("st4", False)
        Assert.True(db.GetOrDefault(Of Boolean)("flag", False))
        Assert.False(db.GetOrDefault(Of Boolean)("off", True))
        Assert.Equal(300, db.GetOrDefault(Of Integer)("n", 0))
        Assert.Equal(New Rectangle(10, 20, 30, 40), db.GetOrDefault(Of Rectangle)("r", Rectangle.Empty))
        ' Fields that are not numbers leave the text as it is.
        Assert.Equal("xx,y,z,w,v", db.GetOrDefault(Of String)("t", Nothing))
        DirectCast(db, IDisposable).Dispose()
    End Sub

    ' LNK.dat: shortcuts read once are answered from the cache file after a restart, also after one
    ' changed and one went away once the file was first saved (the enumerator asks with the file time).
    <Fact>
    Public Sub ShortcutCacheReloadsItsRecordsAfterRestart()
        GraphicsResources.InitializeCultureInfo() : NameHelper.F1()
        File.Delete(NameHelper.F5 & "LNK.dat")
        Dim dir As String = Path.Combine(Path.GetTempPath(), "lnk" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Const n As Integer = 12
        Dim links(n - 1) As String, targets(n - 1) As String, target As String = Nothing
        Dim cache As New lib_shortcut()
        For i As Integer = 0 To n - 1
            links(i) = Path.Combine(dir, "l" & i & ".lnk") : targets(i) = Path.Combine(dir, "t" & i & ".txt")
            File.WriteAllText(targets(i), "")
            cache.SaveLinkToPath(targets(i), links(i))
        Next
        targets(0) = Path.Combine(dir, "new.txt") : File.WriteAllText(targets(0), "")
        cache.Close()
        cache = New lib_shortcut()
        For i As Integer = 0 To n - 1
            Assert.True(cache.TryGetTarget(links(i), target))
        Next
        cache.Close()
        cache = New lib_shortcut()
        cache.SaveLinkToPath(targets(0), links(0)) : File.Delete(links(1))
        cache.Close()
        cache = New lib_shortcut()
        Assert.True(cache.TryGetTarget(links(0), target, API.gT())) : Assert.Equal(targets(0), target)
        cache.Close()
        cache = New lib_shortcut()
        Assert.False(cache.TryGetTarget(links(1), target, API.gT()))
        cache.Close()
        For i As Integer = 0 To n - 1
            File.Delete(links(i))
        Next
        cache = New lib_shortcut()
        Assert.False(cache.TryGetTarget(links(1), target))
        For i As Integer = 2 To n - 1
            Assert.True(cache.TryGetTarget(links(i), target)) : Assert.Equal(targets(i), target)
        Next
        Assert.True(cache.TryGetTarget(links(0), target)) : Assert.Equal(targets(0), target)
        cache.Close()
        Directory.Delete(dir, True)
    End Sub

    ' The cache saves on a timer while it runs (Flush, here called at once instead of after ten
    ' minutes): a shortcut first seen after the last save and changed after a whole write is saved once.
    <Fact>
    Public Sub ShortcutCacheKeepsTheNewestRecordAcrossTimedSaves()
        GraphicsResources.InitializeCultureInfo() : NameHelper.F1()
        File.Delete(NameHelper.F5 & "LNK.dat")
        Dim dir As String = Path.Combine(Path.GetTempPath(), "lnk" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Const n As Integer = 12
        Dim links(n - 1) As String, targets(n - 1) As String, target As String = Nothing
        Dim cache As New lib_shortcut()
        For i As Integer = 0 To n - 1
            links(i) = Path.Combine(dir, "l" & i & ".lnk") : targets(i) = Path.Combine(dir, "t" & i & ".txt")
            cache.SaveLinkToPath(targets(i), links(i))
        Next
        cache.Close()
        cache = New lib_shortcut()
        For i As Integer = 1 To n - 1
            Assert.True(cache.TryGetTarget(links(i), target))
        Next
        cache.Close()
        cache = New lib_shortcut()
        Assert.True(cache.TryGetTarget(links(0), target))
        cache.SaveLinkToPath(targets(5), links(5))
        Dim flush As Reflection.MethodInfo = GetType(CacheBase(Of lib_shortcut.ShortcutData)).GetMethod("Flush", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Assert.True(CBool(flush.Invoke(cache, New Object() {100})))
        targets(0) = Path.Combine(dir, "new.txt")
        Dim other As New lib_shortcut() : other.SaveLinkToPath(targets(0), links(0)) : other.Close()
        Assert.True(cache.TryGetTarget(links(0), target, API.gT()))
        cache.Close()
        File.Delete(links(0))
        cache = New lib_shortcut()
        Assert.True(cache.TryGetTarget(links(0), target)) : Assert.Equal(targets(0), target)
        cache.Close()
        Directory.Delete(dir, True)
    End Sub

    ' The file enumerators of several windows ask the shortcut cache at once.
    <Fact>
    Public Sub ShortcutCacheAnswersRightUnderConcurrentLoads()
        GraphicsResources.InitializeCultureInfo() : NameHelper.F1()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "lnk" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Const n As Integer = 64
        Dim links(n - 1) As String, targets(n - 1) As String, wrong As Integer
        Dim cache As New lib_shortcut()
        For i As Integer = 0 To n - 1
            links(i) = Path.Combine(dir, "l" & i & ".lnk") : targets(i) = Path.Combine(dir, "t" & i & ".txt")
            cache.SaveLinkToPath(targets(i), links(i))
        Next
        cache.Close()
        For round As Integer = 1 To 300
            File.Delete(NameHelper.F5 & "LNK.dat")
            cache = New lib_shortcut()
            Dim threads As New List(Of Threading.Thread)
            For t As Integer = 0 To 7
                Dim first As Integer = t * 7
                threads.Add(New Threading.Thread(Sub()
                                                     Dim target As String = Nothing
                                                     For j As Integer = 0 To 3 * n - 1
                                                         Dim i As Integer = (first + j * 5) Mod n
                                                         If Not cache.TryGetTarget(links(i), target) OrElse target <> targets(i) Then Threading.Interlocked.Increment(wrong)
                                                     Next
                                                 End Sub))
                threads(t).Start()
            Next
            threads.ForEach(Sub(th) th.Join())
            cache.Close()
        Next
        Directory.Delete(dir, True)
        Assert.Equal(0, wrong)
    End Sub
End Class
