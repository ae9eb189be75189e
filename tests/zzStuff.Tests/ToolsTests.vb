Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class ToolsTests
    ''' <summary>
    ''' xUnit builds a new instance of the test class for each test, so field changes such as
    ''' LogDirectory in one test do not carry into another.
    ''' </summary>
    Private ReadOnly Tools As New zzStuff

    <Fact>
    Public Sub ExtractCode_CutsEachItemFromTheSourceAndExtractCodeIfNeedBeKeepsTheCode()
        Dim t As String = "to1,to2,"
        Assert.Equal("to1", Tools.Text.ExtractCode(t, True, ","))
        Assert.Equal("to2,", t)
        Assert.Equal("to2", Tools.Text.ExtractCode(t))
        ' Once t is empty no delimiter is found, so the whole (empty) text is returned and t stays
        ' "".
        Assert.Equal("", Tools.Text.ExtractCode(t, True, ","))
        Assert.Equal("", t)

        Dim range As String = "100-200"
        Assert.Equal("100", Tools.Text.ExtractCode(range, False, "-"))
        Assert.Equal("100-200", range)
        Dim nominal As String = "4000/CC1"
        Assert.Equal("4000", Tools.Text.ExtractCode(nominal, True, "/"))
        ' The first call left "CC1", which holds no "/", so the whole rest is returned and nominal
        ' is emptied.
        Assert.Equal("CC1", Tools.Text.ExtractCode(nominal, True, "/"))
        Assert.Equal("", nominal)

        Dim code As String = "GBP, Pound Sterling"
        ' The code is trimmed after it is cut, so "GBP, Pound Sterling" becomes "GBP".
        Tools.Text.ExtractCodeIfNeedBe(code, ",")
        Assert.Equal("GBP", code)
        Dim plain As String = "EUR"
        Tools.Text.ExtractCodeIfNeedBe(plain)
        Assert.Equal("EUR", plain)
        ' The split gives Heading, A, " Alpha", B, " Beta"; "b" matches "B" after trimming and
        ' ignoring case, and the next item comes back untrimmed.
        Assert.Equal(" Beta", Tools.Text.ExtractCodeAfterThisCode("Heading,A, Alpha,B, Beta", "b"))
    End Sub

    <Fact>
    Public Sub TagSections_ReadValuesBetweenTagsAndFallBackToTheDefault()
        ' The text after the closing Destination tag lies outside the section and does not affect
        ' its value.
        Dim request As String = "<company>3</company>" & vbCrLf & "<Destination>2</Destination>    0=Preview" & vbCrLf & "<EmailTO></EmailTO>"
        Assert.Equal("3", Tools.Tags.HTMLGetSectionFromTag("company", request, "", 0))
        Assert.Equal("2", Tools.Tags.HTMLGetSectionFromTag("Destination", request))
        ' Both markers are found, so the empty section wins over the default "x".
        Assert.Equal("", Tools.Tags.HTMLGetSectionFromTag("EmailTO", request, "x", 0))
        Assert.Equal("none", Tools.Tags.HTMLGetSectionFromTag("Title", request, "none", 0))
        Assert.Equal("0", Tools.Tags.HTMLGetSection("<errorcode>", " <errorcode>0</errorcode> ", "</errorcode>", "", 0))
        ' Without an end marker the default is returned, even though the start marker is present.
        Assert.Equal("", Tools.Tags.HTMLGetSection("<errorcode>", "<errorcode>0", "</errorcode>", "", 0))
    End Sub

    <Fact>
    Public Sub Words_RemoveLastAndTakeFirstOrLast()
        Assert.Equal("1.2.3", Tools.Text.RemoveLastWord("1.2.3.4", "."))
        Assert.Equal("nodots", Tools.Text.RemoveLastWord("nodots", "."))
        Assert.Equal("/install", Tools.Text.ExtractFirstWord("/install Install for this user", " ", 0))
        Assert.Equal("a@b.com", Tools.Text.ExtractLastWord("To a@b.com", " ", 0))
        ' vbLf is below 32, so the first word stops there.
        Assert.Equal("SOP", Tools.Text.ExtractFirstWordCharLess32("SOP" & vbLf & "Author"))
    End Sub

    <Fact>
    Public Sub LogToActualFile_StartsAfreshPastTheSizeCap()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zzStuffTests_" & Guid.NewGuid().ToString("N"))
        ' The "sub" folder does not exist yet; LogToActualFile creates it before writing.
        Dim fileName As String = Path.Combine(folder, "sub", "x.log")
        Try
            ' This line is 19 timestamp characters, a tab, "first", a tab, "a" and CRLF: 29 bytes,
            ' within the 40-byte cap, so the second call appends.
            Tools.logs.LogToActualFile(fileName, "first", "a", "", "", "", "", "", "", "", "", "", 40)
            Tools.logs.LogToActualFile(fileName, "second", "", "", "", "", "", "", "", "", "", "", 40)
            Dim text As String = File.ReadAllText(fileName)
            Assert.Contains("first" & vbTab & "a", text)
            Assert.Contains("second", text)
            ' The file now holds 29 + 28 = 57 bytes, over 40, so it is deleted before "third" is
            ' written.
            Tools.logs.LogToActualFile(fileName, "third", "", "", "", "", "", "", "", "", "", "", 40)
            text = File.ReadAllText(fileName)
            Assert.DoesNotContain("first", text)
            Assert.Contains("third", text)
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Registry_RoundTripsValuesControlsAndTheDebugSwitch()
        ' A unique key name keeps runs apart and lets the Finally block delete everything it made.
        Dim root As String = "zzStuffTests" & Guid.NewGuid().ToString("N")
        Dim folder As String = Path.Combine(Path.GetTempPath(), root)
        Try
            Tools.Registry.SaveLocalUser("Software\" & root & "\Settings", "WorkingDirectory", "/tmp/pt")
            Assert.Equal("/tmp/pt", Tools.Registry.getLocalUser("Software\" & root & "\Settings", "WorkingDirectory", ""))
            Assert.Equal("dflt", Tools.Registry.getLocalUser("Software\" & root & "\Settings", "Missing", "dflt"))

            Dim box As New CheckBox With {.Name = "CheckStock"}
            ' Nothing is saved yet, so the default True checks the box.
            Tools.Registry.MakeTxtPersistant(False, box, root & "\Ext", zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
            Assert.True(box.Checked)
            box.Checked = False
            Tools.Registry.MakeTxtPersistant(True, box, root & "\Ext", zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
            box.Checked = True
            Tools.Registry.MakeTxtPersistant(False, box, root & "\Ext", zzStuff.zzzRegistrySettings.fieldType.checkBox, True)
            Assert.False(box.Checked)

            Tools.logs.LogDirectory = folder
            Tools.logs.registeryLogSwitch = "Software\" & root & "\Settings"
            ' The switch key holds no "debug" value yet, so DebugIsOn reads "0" and nothing is
            ' written.
            Tools.logs.debugPrintLine("off", "", "", "", "", "", "", "", "", "", "", 1024000)
            Assert.False(File.Exists(Path.Combine(folder, "debuglog.log")))
            Tools.Registry.SaveLocalUser("Software\" & root & "\Settings", "debug", 1)
            Tools.logs.debugPrintLine("on", "x=1", "", "", "", "", "", "", "", "", "", 1024000)
            ' LogFileName lowercases "debugLog", giving debuglog.log.
            Assert.Contains("on" & vbTab & "x=1", File.ReadAllText(Path.Combine(folder, "debuglog.log")))
        Finally
            Tools.Registry.DeleteLocalUserSubKey("Software\" & root)
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
        ' After the tree is deleted OpenSubKey finds no key, so the default comes back.
        Assert.Equal("gone", Tools.Registry.getLocalUser("Software\" & root & "\Settings", "WorkingDirectory", "gone"))
    End Sub

    <Fact>
    Public Sub Encryption_RoundTrips()
        Dim secret As String = "<Password>p@ss £1</Password>" & vbCrLf
        Dim cipher As String = Tools.Encrypt2.EncryptSHA384(secret, "ENCRYPTION_KEY_PLACEHOLDER")
        Assert.NotEqual(secret, cipher)
        Assert.Equal(secret, Tools.Encrypt2.DecryptSHA384(cipher, ""))
        ' A different key hashes to a different AES key and IV, so decryption either fails and
        ' returns "" or gives other text.
        Assert.NotEqual(secret, Tools.Encrypt2.DecryptSHA384(cipher, "other key"))
        Assert.Equal("pw", Tools.Encript.Dycript(Tools.Encript.EnCript("pw")))
        Assert.Equal("5,20240101,", Tools.encrypt.Decrypt(Tools.encrypt.Encrypt("5,20240101,")))
    End Sub
End Class
