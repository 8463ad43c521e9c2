Imports System.IO
Imports Moq
Imports SiMon_Classes
Imports Xunit

Public Class SiMonClassesTests

    <Fact>
    Public Sub DataKonfig_StoresValue_ReadsItBackPerType()
        ' Writing through lastvalueint with trigger True stores 42 as the text "42" in LastValue.
        ' Each typed getter then converts that text, and its second argument is the value returned
        ' when conversion fails. That is why the bool reading of 42 gives 1 and not the 0 that was
        ' passed.
        Dim dk As New clsDataKonfig With {.sName = "dk1"}
        dk.lastvalueint(True, 1) = 42
        Assert.Equal("42", dk.LastValue)
        Assert.Equal(42L, dk.lastvalueint(True, 1))
        Assert.Equal(42.0, dk.lastvaluenumeric(True, 1))
        Assert.Equal(1, dk.lastvaluebool(True, 0))
        Assert.Equal("42", dk.lastvaluetext(True, 1))

        Dim stamp As New Date(2024, 5, 6, 7, 8, 9)
        ' The datetime setter and getter must round-trip the exact stamp, seconds included.
        dk.lastvaluedatetime(True, 1) = stamp
        Assert.Equal(stamp, dk.lastvaluedatetime(True, 1))
    End Sub

    <Fact>
    Public Sub DataKonfig_TextThatDoesNotConvert_GivesDefault()
        Dim dk As New clsDataKonfig
        dk.lastvaluetext(True, 1) = "abc"
        ' "abc" parses as no number, so each typed getter returns its own default argument: 7, 5.0
        ' and 0.
        Assert.Equal(7L, dk.lastvalueint(True, 7))
        Assert.Equal(5.0, dk.lastvaluenumeric(True, 5))
        Assert.Equal(0, dk.lastvaluebool(True, 0))
    End Sub

    <Fact>
    Public Sub DataKonfig_LoadedColumnsOfOtherTypes_KeepTheValueOfValuetyp()
        Dim dk As New clsDataKonfig With {.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric}
        dk.lastvaluenumeric(True) = 21.5
        ' valuetyp is Numeric, so writing an empty text after the numeric write must leave the
        ' numeric value at 21.5.
        dk.lastvaluetext(True) = ""
        Assert.Equal(21.5, dk.lastvaluenumeric(True, 1))
        ' A non-empty text is written with trigger False, yet the numeric getter then reads 22.0,
        ' so text with content does replace the value.
        dk.lastvaluetext(False) = "22"
        Assert.Equal(22.0, dk.lastvaluenumeric(True, 1))
    End Sub

    <Fact>
    Public Sub DataKonfig_SetWithoutTrigger_ThenTriggerForm_RaisesOnceAndKeepsValue()
        Dim dk As New clsDataKonfig
        Dim raised = 0
        AddHandler dk.ValueChanged, Sub(s, e) raised += 1
        ' Trigger False stores 2.5 without raising ValueChanged.
        dk.lastvaluenumeric(False, 1) = 2.5
        Assert.Equal(0, raised)
        ' The form with trigger True and Nothing for both arguments raises ValueChanged once and
        ' leaves 2.5 in place. A normal triggered write afterwards raises it a second time.
        dk.lastvaluenumeric(True, Nothing) = Nothing
        Assert.Equal(1, raised)
        Assert.Equal(2.5, dk.lastvaluenumeric(True, 1))
        dk.lastvaluenumeric(True, 1) = 3.5
        Assert.Equal(2, raised)
    End Sub

    <Fact>
    Public Sub DBSettings_JiniFile_IsRead_AndMissingFieldIsRefused()
        ' A fresh temporary subdirectory is used for each run, so the two .jini files never meet
        ' files from other runs.
        Dim dir = Directory.CreateTempSubdirectory().FullName
        Dim good = Path.Combine(dir, "good.jini")
        Dim bad = Path.Combine(dir, "bad.jini")
        File.WriteAllText(good, "{""GLOBAL"":{""DBType"":5,""DBNameC"":""c.db"",""DBNameH"":""h.db""}}")
        ' The bad file differs from the good one only by lacking DBNameH, so a missing DBNameH
        ' alone is enough for ReadSettings to refuse it.
        File.WriteAllText(bad, "{""GLOBAL"":{""DBType"":5,""DBNameC"":""c.db""}}")
        Dim service As New DBSettingsFileService()
        Dim output As clsIniOutput = Nothing

        ' ReadSettings reports success as its Boolean result and hands the parsed settings back
        ' through output, which is filled in the caller's variable.
        Assert.True(service.ReadSettings(good, output))
        Assert.Equal(enumDBType.sqlite, output.GLOBAL.DBType)
        Assert.Equal("h.db", output.GLOBAL.DBNameH)
        Assert.False(service.ReadSettings(bad, output))
    End Sub

    <Fact>
    Public Sub User_SetPassword_HashChecksOnlyTheRightPassword()
        Dim user As New clsUser With {.Benutzername = "u"}
        user.SetPassword("secret")
        ' The check recomputes the hash from the candidate password with the user's stored salt,
        ' iteration count and hash length, then compares byte by byte. The test therefore relies
        ' on SetPassword filling in all three.
        Dim check = Function(pw As String) SiMonUserCrypt.GenerateHash(Text.Encoding.UTF8.GetBytes(pw), user.HashSalt, user.HashIterations, user.PasswortHash.Length).SequenceEqual(user.PasswortHash)
        Assert.True(check("secret"))
        ' Only the letter case differs, so the hash comparison must be case-sensitive.
        Assert.False(check("Secret"))
    End Sub

    <Fact>
    Public Sub BasicSiMonCrypt_RoundTrip()
        Dim pw = SecureStrings.ConvertToSecureString("pw")
        ' Encryption and decryption get the same password and the same Nothing parameter. The
        ' result must differ from the plain text and decrypt back to it unchanged.
        Dim encrypted = BasicSiMonCrypt.EncryptWithParameters("macro text", pw, Nothing)
        Assert.NotEqual("macro text", encrypted)
        Assert.Equal("macro text", BasicSiMonCrypt.DecryptWithParameters(encrypted, pw, Nothing))
    End Sub

    <Fact>
    Public Sub XNSystemHistory_Clone_GivesAHistoryCopy()
        Dim history As New clsXNSystemHistory With {.BEZ = "b", .WERTTEXT = "v"}
        ' Clone must return the concrete history type, not a base type, and carry WERTTEXT over.
        Dim copy = history.Clone()
        Assert.IsType(Of clsXNSystemHistory)(copy)
        Assert.Equal("v", copy.WERTTEXT)
    End Sub

    <Fact>
    Public Sub MacroMetaDataParser_ReadsHeaderAfterTriggerLine()
        Dim macro As New clsMacro With {.sName = "m1", .MacroText =
            "'TriggerDK: a" & vbLf &
            "'meta: {""macroTemplate"":""Tpl1"",""macroTriggerDKs"":[""a""],""replaces"":{""in1"":{""inputType"":0,""value"":""dk1"",""valueType"":3}}}" & vbLf &
            "SI.MacroWert(""x"") = 1"}
        ' The meta comment is the second line, right after the 'TriggerDK line.
        ' IsMetaDataInCorrectFormat reports its position through line, and the test expects 2.
        Dim parser As New clsMacroMetaDataParser(macro, True)
        Dim line As Integer
        Assert.True(parser.IsMetaDataInCorrectFormat(line))
        Assert.Equal(2, line)
        Assert.Equal("Tpl1", parser.GetMacroTemplate())
        ' GetReplaces is keyed by input name; in1's value is the data point name dk1 from the JSON
        ' header.
        Assert.Equal("dk1", parser.GetReplaces()("in1").Value)
        ' Macro text with no comment header at all has no metadata.
        Assert.False(New clsMacroMetaDataParser(New clsMacro With {.MacroText = "x = 1"}, True).HasMetaData())
    End Sub

    <Fact>
    Public Sub MacroMetaDataGenerator_TemplateWithOnlyTriggerLine_GetsMetaLine()
        ' The template holds only its trigger line, so the generator must add a meta line.
        ' Splitting on NewLine with empties dropped must leave exactly the trigger line followed
        ' by GenerateMacroTemplateMetaDataString.
        Dim generator As New clsMacroMetaDataGenerator(New clsMacroTemplateMetaDataParser("T1", "'TriggerDK: a"))
        Dim code As String = Nothing
        Assert.True(generator.TryGenerateFullMacroTemplateCode(code))
        Assert.Equal({"'TriggerDK: a", generator.GenerateMacroTemplateMetaDataString()}, code.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    ''' <summary>
    ''' Subclass through which the tests construct XamlReplacer, passing the cache and provider
    ''' through with an empty string as the middle argument.
    ''' </summary>
    Private Class TestReplacer
        Inherits XamlReplacer
        Public Sub New(cache As clsCacheBase, provider As IDatakonfigProvider)
            MyBase.New(cache, "", provider)
        End Sub
    End Class

    <Fact>
    Public Sub XamlReplacer_TwoVersionBlocksWithElse_EachTakesItsOwnElse()
        ' CallBase makes the mocked clsCacheBase run its real members, so replacer and provider
        ' work on actual cache behaviour.
        Dim cache = New Mock(Of clsCacheBase)() With {.CallBase = True}.Object
        Dim replacer As New TestReplacer(cache, New DatakonfigProvider(cache))
        ' Version 1.0 fails both >= 9.0 conditions, so the commented <A/> and <C/> are dropped.
        ' The content before each ELSE marker, <B/> and <D/>, is kept, and <M/> between the blocks
        ' stays. The expected string matches only if the first ELSE is not paired with the second
        ' block.
        Dim xaml = "<!-- @VIEWERVERSION >= 9.0 <A/> @VIEWERVERSION --><B/><!-- @VIEWERVERSION ELSE --><M/>" &
                   "<!-- @VIEWERVERSION >= 9.0 <C/> @VIEWERVERSION --><D/><!-- @VIEWERVERSION ELSE -->"
        Assert.Equal("<B/><M/><D/>", replacer.ReplaceVersionTags(xaml, New Version(1, 0)))
    End Sub

    <Fact>
    Public Sub XamlReplacer_PutsDataKonfigValueIntoXaml()
        Dim cache = New Mock(Of clsCacheBase)() With {.CallBase = True}.Object
        Dim dk As New clsDataKonfig With {.sName = "Temp"}
        ' The value is set before the data point enters the cache; the replacer must turn the
        ' $|SimonDK:Temp|$ token into its value 21.
        dk.lastvaluenumeric(True, 1) = 21
        cache.NewDKCacheDictionary.TryAdd(dk.sName, dk)
        Dim replacer As New TestReplacer(cache, New DatakonfigProvider(cache))
        Assert.Equal("<TextBlock Text=""21""/>", replacer.ReplaceSimonDKs("<TextBlock Text=""$|SimonDK:Temp|$""/>"))
    End Sub

    <Fact>
    Public Sub DKCacheAdd_NameCachedWithRegularID_HandsBackTheCachedDK()
        Dim cache = New Mock(Of clsCacheBase)() With {.CallBase = True}.Object
        Dim cached As New clsDataKonfig With {.sName = "Temp", .ID = 5}
        cache.NewDKCacheDictionary.TryAdd(cached.sName, cached)
        ' The cache already holds Temp with ID 5. Adding a new Temp with ID -1 makes DKCacheAdd
        ' replace the caller's variable with the cached instance, so dk must be passed by
        ' reference.
        Dim dk As New clsDataKonfig With {.sName = "Temp", .ID = -1}
        cache.DKCacheAdd(dk)
        Assert.Same(cached, dk)
    End Sub
End Class
