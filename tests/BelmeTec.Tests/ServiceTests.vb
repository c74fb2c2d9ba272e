''' <summary>
''' Exercises the running license server end to end by sending tagged text requests through a shared
''' LicenseService fixture, then checking each reply, the debug log and the files left on disk. The
''' fixture is created once and shared by every test in this class, so settings files written by one
''' test stay in the settings folder for the others. Each test therefore writes its own settings
''' names to keep apart. Host signals are tested on a separate service instance because they stop
''' the host, and two library helpers are checked directly without any server.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of LicenseService)

    Private ReadOnly Service As LicenseService
    ''' <summary>
    ''' Every accepted reply begins with this prefix, and a request must carry it followed by the
    ''' public key, as the refused requests below show.
    ''' </summary>
    Private Const Tag As String = "BelmeTecLicenseServer:"

    Public Sub New(ByVal Fixture As LicenseService)
        Service = Fixture
    End Sub

    ''' <summary>
    ''' SettingsFolder is joined by plain concatenation, so it must already end with a separator; a
    ''' settings file is named Name.Product, e.g. Read.Wise Office.
    ''' </summary>
    Private Sub WriteSettings(ByVal Name As String, ByVal Product As String, ByVal Text As String)
        IO.File.WriteAllText(Service.SettingsFolder & Name & "." & Product, Text)
    End Sub

    <Fact>
    Public Sub StartsWithAppInfoSettingsAndLogsInvalidLicenceLines()
        Assert.StartsWith(Tag, Service.Request("GetVersion"))
        Assert.True(IO.Directory.Exists(Service.SettingsFolder))
        Dim Log As String = Service.Log()
        Assert.Contains("Public Key set to: " & Service.PublicKey, Log)
        ' Start-up must have read the key notakey and logged it as invalid.
        Assert.Contains("Parsing license key: notakey", Log)
        Assert.Contains("Key is INVALID", Log)
    End Sub

    <Fact>
    Public Sub RefusesRequestsWithoutTheTagOrWithAnotherPublicKey()
        ' A wrong prefix, a wrong public key and a missing command each get an empty reply, and
        ' the refusal shows up as a FailureAudit log entry.
        Assert.Equal("", Service.Send("Other:" & Service.PublicKey & ":GetVersion"))
        Assert.Equal("", Service.Send(Tag & "WrongKey:GetVersion"))
        Assert.Equal("", Service.Send(Tag & Service.PublicKey))
        Assert.Contains("FailureAudit", Service.Log())
    End Sub

    <Fact>
    Public Sub GetVersionAnswersTheAssemblyVersion()
        ' The version is read from the metadata of BelmeTec.exe, so the reply must match its full
        ' Version.ToString text.
        Dim Version As Version = Reflection.AssemblyName.GetAssemblyName(IO.Path.Combine(Service.Folder, "BelmeTec.exe")).Version
        Assert.Equal(Tag & Version.ToString, Service.Request("GetVersion"))
    End Sub

    <Fact>
    Public Sub GetMachineIDAnswersTheSameFifteenDigitsEveryTime()
        Dim Answer As String = Service.Request("GetMachineID")
        Assert.Matches("^BelmeTecLicenseServer:\d{5}-\d{5}-\d{5}$", Answer)
        Assert.Equal(Answer, Service.Request("GetMachineID"))
        ' The custom format pads the number to fifteen digits in groups of five, e.g. 123 becomes
        ' 00000-00000-00123.
        Assert.Equal(Tag & Format(BelmeTecLicensing.BelmeTec.Common.GetMachineID(), "00000-00000-00000"), Answer)
    End Sub

    <Theory>
    <InlineData("hello")>
    <InlineData("0123-ABCD-4567")>
    <InlineData("")>
    Public Sub AddLicenseRefusesKeysNotValidHere(ByVal Key As String)
        ' The licence store must be unchanged after a refused add, and the product list stays
        ' empty, just the bare tag.
        Dim Before As String = IO.File.ReadAllText(IO.Path.Combine(Service.Folder, "licenses.dat"))
        Assert.Equal(Tag & "Failed", Service.Request("AddLicense:" & Key))
        Assert.Equal(Before, IO.File.ReadAllText(IO.Path.Combine(Service.Folder, "licenses.dat")))
        Assert.Equal(Tag, Service.Request("GetLicensedProducts"))
    End Sub

    <Fact>
    Public Sub UnlicensedProductIsRefusedEverywhere()
        Assert.Equal(Tag & "Failed", Service.Request("RemoveLicense:Wise Office"))
        ' Argument order differs: RequestLicense and ReleaseLicense take M1 before the ID, while
        ' Heartbeat takes the ID first.
        Assert.Equal(Tag & "False", Service.Request("RequestLicense:M1:13903"))
        Assert.Equal(Tag & "False", Service.Request("ReleaseLicense:M1:13903"))
        Assert.Equal(Tag & "False", Service.Request("Heartbeat:13903:M1"))
        Assert.Equal(Tag, Service.Request("GetLicenseString:13903"))
        Assert.Equal(Tag, Service.Request("GetActiveUsers:Wise Office"))
        Assert.Equal(Tag, Service.Request("GetLicensedProducts"))
    End Sub

    <Fact>
    Public Sub LicenseDataOfAnUnlicensedProductHasDefaults()
        ' Splitting on the colon makes field 0 the tag without its colon, leaving four data
        ' fields.
        Dim Fields() As String = Service.Request("GetLicenseData:Wise Office").Split(":"c)
        Assert.Equal(5, Fields.Length)
        Assert.Equal("", Fields(1))
        Assert.Equal(Date.MinValue.ToShortDateString(), Fields(2))
        Assert.Equal({"0", "0"}, Fields.Skip(3).ToArray())
        ' Looking up by ID 13903 must give the same reply as looking up by the name Wise Office.
        Assert.Equal(Service.Request("GetLicenseData:Wise Office"), Service.Request("GetLicenseDataByID:13903"))
    End Sub

    <Theory>
    <InlineData("402958", "ApplicationXtender Utilities")>
    <InlineData("231618", "AX Linking Utility")>
    <InlineData("221587", "ApplicationXtender Audit Reporting")>
    <InlineData("211422", "Migration Master Premium")>
    <InlineData("13903", "Wise Office")>
    <InlineData("161137", "AX Auditing and Retention")>
    <InlineData("1", "Unknown Application")>
    Public Sub ListsSettingsByNameAndByProductID(ByVal ID As String, ByVal Product As String)
        WriteSettings("ListA", Product, "a")
        WriteSettings("ListB", Product, "b")
        WriteSettings("ListC", "Other Product", "c")
        ' The tag is stripped before splitting, so Names holds only settings names.
        Dim Names() As String = Service.Request("GetListOfSettings:" & Product).Substring(Tag.Length).Split(":"c)
        ' Only names starting with List are compared, since the shared folder may hold other
        ' tests' files for the same product; ListC belongs to another product and must not appear.
        Assert.Equal({"ListA", "ListB"}, Names.Where(Function(n) n.StartsWith("List")).OrderBy(Function(n) n).ToArray())
        Assert.Equal(Service.Request("GetListOfSettings:" & Product), Service.Request("GetListOfSettingsByID:" & ID))
    End Sub

    <Fact>
    Public Sub ReadsSettingsByNameAndByProductID()
        WriteSettings("Read", "Wise Office", "line one:two")
        ' Text after the settings name is returned whole, colons included, after the True field.
        Assert.Equal(Tag & "True:line one:two", Service.Request("GetSettings:Wise Office:Read"))
        Assert.Equal(Tag & "True:line one:two", Service.Request("GetSettingsByID:13903:Read"))
        Assert.Equal(Tag & "False:Failed. Reason=Settings do not exist.", Service.Request("GetSettings:Wise Office:Missing"))
        Assert.Equal(Tag & "False:Failed. Reason=Settings do not exist.", Service.Request("GetSettingsByID:13903:Missing"))
        ' A name with a path part is refused as an invalid name rather than reported as missing.
        Assert.Equal(Tag & "False:Failed. Reason=Invalid settings name.", Service.Request("GetSettings:Wise Office:../Read"))
    End Sub

    <Fact>
    Public Sub SavesOnlyExistingSettings()
        WriteSettings("Save", "Wise Office", "old")
        ' Everything after the settings name, colons included, becomes the new file content.
        Assert.Equal(Tag & "Success.", Service.Request("SaveSettings:Wise Office:Save:new:text"))
        Assert.Equal("new:text", IO.File.ReadAllText(Service.SettingsFolder & "Save.Wise Office"))
        Assert.Equal(Tag & "Success.", Service.Request("SaveSettingsByID:13903:Save:by id"))
        Assert.Equal("by id", IO.File.ReadAllText(Service.SettingsFolder & "Save.Wise Office"))
        Assert.Equal(Tag & "Failed. Reason=Settings do not exist.", Service.Request("SaveSettings:Wise Office:Missing:x"))
        Assert.Equal(Tag & "Failed. Reason=Settings do not exist.", Service.Request("SaveSettingsByID:13903:Missing:x"))
        ' Saving never creates a file; an unknown name fails and leaves nothing behind.
        Assert.False(IO.File.Exists(Service.SettingsFolder & "Missing.Wise Office"))
    End Sub

    <Fact>
    Public Sub DeletesSettingsByNameAndByProductID()
        WriteSettings("DeleteA", "Wise Office", "a")
        WriteSettings("DeleteB", "Wise Office", "b")
        ' Delete replies Success without the full stop that Save uses.
        Assert.Equal(Tag & "Success", Service.Request("DeleteSettings:Wise Office:DeleteA"))
        Assert.Equal(Tag & "Success", Service.Request("DeleteSettingsByID:13903:DeleteB"))
        Assert.False(IO.File.Exists(Service.SettingsFolder & "DeleteA.Wise Office"))
        Assert.False(IO.File.Exists(Service.SettingsFolder & "DeleteB.Wise Office"))
        Assert.Equal(Tag & "Failed. Reason=Settings do not exist.", Service.Request("DeleteSettings:Wise Office:DeleteA"))
        Assert.Equal(Tag & "Failed. Reason=Settings do not exist.", Service.Request("DeleteSettingsByID:13903:DeleteB"))
    End Sub

    <Fact>
    Public Sub ClonesSettingsToANewNameOnly()
        WriteSettings("Clone", "Wise Office", "cloned text")
        Assert.Equal(Tag & "Success", Service.Request("CloneSettings:Wise Office:Clone:CloneCopy"))
        Assert.Equal("cloned text", IO.File.ReadAllText(Service.SettingsFolder & "CloneCopy.Wise Office"))
        ' Cloning onto an existing name fails; only the reason prefix is checked.
        Assert.StartsWith(Tag & "Failed. Reason=", Service.Request("CloneSettings:Wise Office:Clone:CloneCopy"))
        Assert.Equal(Tag & "Failed. Reason=Settings do not exist.", Service.Request("CloneSettings:Wise Office:Missing:Other"))
        ' A failed clone from a missing source must not create the target.
        Assert.False(IO.File.Exists(Service.SettingsFolder & "Other.Wise Office"))
    End Sub
End Class

''' <summary>
''' Uses its own LicenseService rather than a shared fixture, because the test pauses and finally
''' stops the host.
''' </summary>
Public Class ServiceControlTests

    <Fact>
    Public Sub PauseContinueAndStopFollowTheHostSignals()
        Using Service As New LicenseService()
            ' USR1 pauses the host, so requests get an empty reply until USR2 resumes it.
            Service.Signal("USR1")
            Assert.Equal("", Service.Request("GetVersion"))
            Service.Signal("USR2")
            Assert.StartsWith("BelmeTecLicenseServer:", Service.Request("GetVersion"))
            Service.Signal("TERM")
            ' TERM must make the host process exit within 10000 ms, after which requests get no
            ' reply and the log ends with the closing message.
            Assert.True(Service.Host.WaitForExit(10000))
            Assert.Equal("", Service.Request("GetVersion"))
            Assert.EndsWith("Closing debug log and exiting." & Environment.NewLine, Service.Log())
        End Using
    End Sub
End Class

''' <summary>
''' Checks the licensing library's helpers directly, without a running server.
''' </summary>
Public Class LicensingLibraryTests

    <Fact>
    Public Sub HexPairsBecomeCharactersAndXorUndoesItself()
        Assert.Equal("AB:1", BelmeTecLicensing.BelmeTec.Common.HexToStr("41423A31"))
        ' The key repeats over the text: A xor A is 0, A xor B (65 xor 66) is 3, then the key
        ' wraps back to A, giving 0 again.
        Assert.Equal(ChrW(0) & ChrW(3) & ChrW(0), BelmeTecLicensing.BelmeTec.Common.StrXOR("AAA", "AB"))
        ' XOR with the same key twice returns the original text.
        Assert.Equal("text", BelmeTecLicensing.BelmeTec.Common.StrXOR(BelmeTecLicensing.BelmeTec.Common.StrXOR("text", "key"), "key"))
        ' A pair that is not hexadecimal raises FormatException.
        Assert.Throws(Of FormatException)(Function() BelmeTecLicensing.BelmeTec.Common.HexToStr("zz"))
    End Sub
End Class
