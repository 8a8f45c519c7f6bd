Imports System.Windows.Forms

Public Class GeneralHelpersTests
    <Fact>
    Public Sub NullsBecomeTheDefaults()
        ' DBNull and Nothing become -1 unless a default is passed, as the 7 shows. Numeric strings
        ' are parsed.
        Assert.Equal({-1, -1, 12, 7}, {NullToInteger(DBNull.Value), NullToInt(Nothing), NullToInteger("12"), NullToInt(DBNull.Value, 7)})
        Assert.Equal({"x", "x", "abc"}, {NullToString(DBNull.Value, "x"), NullToString(Nothing, "x"), NullToString("abc", "x")})
        ' With no default, DBNull gives False, and a nonzero Long reads as True.
        Assert.Equal({True, False, True}, {NullToBool(DBNull.Value, True), NullToBoolean(DBNull.Value), NullToBoolean(1L)})
        Assert.Equal(0.0, NullToDouble(DBNull.Value))
        Assert.Equal(2.5, NullToDouble("2.5"))
        ' A null date becomes the start of the Unix epoch, not Date.MinValue.
        Assert.Equal(New Date(1970, 1, 1), NullToDate(DBNull.Value))
    End Sub

    <Fact>
    Public Sub DataRoundTripsThroughBase64AndCommandsThroughALogFile()
        Dim ht As New Hashtable From {{"a", 1}, {"b", "two"}}
        Dim back = CType(DeSerializeDataFromB64(SerializeDatatoB64(ht)), Hashtable)
        Assert.Equal({1, "two"}, {back("a"), back("b")})

        ' Each run gets its own temp folder. The trailing separator matters because the folder is
        ' joined to file names by plain concatenation below.
        Dim sDir = IO.Path.Combine(IO.Path.GetTempPath(), "xpe-test-" & Guid.NewGuid().ToString("N")) & IO.Path.DirectorySeparatorChar
        Dim sFile = ""
        ' AddToLogFile fills sFile with the day's file name, so the later calls append to that
        ' same file.
        Assert.True(AddToLogFile("first command", sFile, sDir))
        Assert.Equal("LOG-" & Format(Now, "yyyy-MM-dd") & ".txt", sFile)
        ' A blank line is written, but LoadCommandsFromFile skips whitespace-only lines, so only
        ' the two commands come back.
        AddToLogFile("   ", sFile, sDir)
        AddToLogFile("second command", sFile, sDir)
        Dim lst As List(Of String) = Nothing
        Assert.True(LoadCommandsFromFile(sDir & sFile, lst))
        Assert.Equal({"first command", "second command"}, lst)
        ' A missing file gives False rather than an exception.
        Assert.False(LoadCommandsFromFile(sDir & "missing.txt", lst))
    End Sub

    <Fact>
    Public Sub TextHelpers()
        ' Runs of spaces and tabs collapse to a single space.
        Assert.Equal("a b c d", RemoveMoreThanOneSpace("a   b" & vbTab & vbTab & "c d"))
        Dim sText = GetExceptionText(New InvalidOperationException("boom"))
        Assert.Contains("---Exception Message", sText)
        Assert.Contains("boom", sText)
    End Sub

    <Fact>
    Public Sub WindowsFormsHelpers()
        Dim txt As New TextBox With {.Text = "1234"}
        ' RestrictCharacters runs after the text has already changed, so it has to remove the
        ' rejected character and put the caret back where it was typed.
        AddHandler txt.TextChanged, Sub(sender, e) RestrictCharacters(sender, "0123456789")
        txt.Select(2, 0)
        txt.SelectedText = "a"
        Assert.Equal("1234", txt.Text)
        ' After "a" is removed the caret stays at 2, the position where it was typed.
        Assert.Equal(2, txt.SelectionStart)
        txt.SelectedText = "5"
        Assert.Equal("12534", txt.Text)
        ' The accepted "5" is inserted at position 2, so the caret moves on to 3.
        Assert.Equal(3, txt.SelectionStart)

        Dim lb As New ListBox()
        lb.Items.AddRange(New Object() {"zone A", "zone B"})
        ' A name that is not in the list gives -1.
        Assert.Equal({1, -1}, {GetListIndexFromName(lb, "zone B"), GetListIndexFromName(lb, "zone C")})

        Dim frm As New Form With {.StartPosition = FormStartPosition.Manual, .Left = 10, .Top = 10}
        Assert.True(IsOnScreen(frm))
        frm.Left = -5000
        ' Moving Left to -5000 places the form off every screen, so IsOnScreen turns False.
        Assert.False(IsOnScreen(frm))
    End Sub
End Class
