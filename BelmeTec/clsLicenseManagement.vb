Public Class clsLicenseManagement
#Region "Private Variables"
    Private _RootFolder As String

    'The actual licensing data (as provided by a license file)
    Private _Licenses As New List(Of LicenseData)

    'Currently checked out licenses.
    Private _CurrentLicenses As New List(Of CurrentLicense)

    'Licenses that are currently available
    Private _AvailableLicenses As New List(Of AvailableLicense)

    'Threadlock, to sync requests
    Private _ThreadLocked As Boolean = False
    Private _ThreadLockTime As Date
#End Region

#Region "Structures"
    Public Structure LicenseData
        Dim EvalNeverExpires As Boolean
        Dim myProductID As Long
        Dim myInstallDate As Date
        Dim bIsEvalLicense As Boolean
        Dim bIsRegistered As Boolean
        Dim bIsFirstInstall As Boolean

        Dim Features() As String
        Dim FeatureLicense() As Long
        Dim FeatureExpire() As Date
        Dim FeatureTimes() As Long
        Dim FeatureCount As Integer

        Dim ExpireDate As Date
        Dim myLicenseKey As String

        Dim AllowedUserCount As Long
    End Structure

    Public Structure AvailableLicense
        Dim ProductName As String
        Dim ProductID As Long
        Dim MaxUsage As Long
        Dim CurrentUsage As Long
        Dim ExpirationDate As Date
    End Structure

    Public Structure CurrentLicense
        Dim RemoteAddress As String
        Dim ProductID As Long

        Dim CheckoutTime As Date
        Dim LastHeartbeatTime As Date
    End Structure

#End Region

#Region "Public Events "
    Public Event LogEvent(ByVal Message As String)

    Private _LockChecker As System.Timers.Timer
    Private Sub LockCheckTimer(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        'Called every thirty seconds. Checks if any current licenses
        'are more than 10 minutes out of date.

        'Check for stale licenses first.
        If Not _CurrentLicenses Is Nothing AndAlso _CurrentLicenses.Count >= 1 Then
            _LockChecker.Enabled = False
            Try
                RaiseEvent LogEvent("LockCheckTimer Fired. Checking for stale licenses.")
                Dim ReleaseFlag As Boolean
                Do : ReleaseFlag = False
                    For Each CurrentLicense As CurrentLicense In _CurrentLicenses
                        'Check each current checkout date...
                        If CurrentLicense.LastHeartbeatTime < Now.AddMinutes(-10) Then
                            RaiseEvent LogEvent("Releasing stale license from '" & CurrentLicense.RemoteAddress & "'")
                            ReleaseLicense(CurrentLicense.RemoteAddress, CurrentLicense.ProductID)
                            ReleaseFlag = True
                            Exit For
                        End If
                    Next CurrentLicense
                Loop While ReleaseFlag = True
            Catch ex As Exception
                _ThreadLocked = False
                RaiseEvent LogEvent("Exception occured in StaleLockTimer. Description=" & ex.Message)
            Finally
                _LockChecker.Enabled = True
            End Try
        End If
    End Sub
#End Region

#Region "Constructor"
    Sub New()

        'Start checking for stale licenses
        _LockChecker = New System.Timers.Timer(30000)
        AddHandler _LockChecker.Elapsed, AddressOf LockCheckTimer
        _LockChecker.Start()

    End Sub
#End Region

#Region "Public Methods"

    Public Sub LoadData(ByVal DataFilePath As String)
        'Updates the list of licenses from an licenses.dat file. This file
        'should be stored in the same folder as the application.

        Dim strCurrentLicense As String

        'Determine the RootFolder to look for the files.
        If DataFilePath Is Nothing OrElse _
        DataFilePath.Length = 0 Then
            DataFilePath = My.Application.Info.DirectoryPath
        End If
        DataFilePath = DataFilePath.TrimEnd("\"c) & "\"
        RaiseEvent LogEvent("Root Path set to: " & DataFilePath)
        _RootFolder = DataFilePath

        If IO.File.Exists(DataFilePath & "licenses.dat") Then
            'Licensing file exists....proceed with reading it.
            RaiseEvent LogEvent("Reading licenses from: " & DataFilePath & "licenses.dat")
            Using filHandle As New IO.StreamReader(DataFilePath & "licenses.dat")

                Do Until filHandle.EndOfStream
                    strCurrentLicense = filHandle.ReadLine
                    If Not strCurrentLicense.StartsWith("'") Then
                        RaiseEvent LogEvent("Parsing license key: " & strCurrentLicense)
                        If Not AddLicense(strCurrentLicense) Then
                            RaiseEvent LogEvent("  --> Key is INVALID.")
                        Else
                            RaiseEvent LogEvent("  --> Key is valid")
                        End If
                    End If
                Loop
                filHandle.Close()
            End Using

        End If

    End Sub

    Public Function RequestLicense(ByVal MachineID As String, ByVal ProductID As Long) As Boolean
        'A Remote address is asking for a particular license. If it is available,
        'register it as being checked out, increment its usage, and remove it from 
        'the valid list.

        Dim AllocationSuccessfull As Boolean = False

        'ThreadLock
        Do While _ThreadLocked = True
            'Threadlock has been activated.
            Do While _ThreadLocked = True And _ThreadLockTime > Now
                System.Threading.Thread.Sleep(50)
            Loop
            'Check to see if we've broken through the threadlock due to stale lock.
            If _ThreadLocked = True Then
                RaiseEvent LogEvent("Threadlock stuck past timeout.")
                _ThreadLocked = False
            Else
                'Proceed
            End If
        Loop

        _ThreadLocked = True
        _ThreadLockTime = Now.AddSeconds(1)

        Try
            MachineID = MachineID.ToUpper()

            'First check to see if the product is already being used.
            Dim AlreadyAllocated As Boolean = False
            For Each CurrentLicense As CurrentLicense In _CurrentLicenses
                If CurrentLicense.RemoteAddress = MachineID AndAlso CurrentLicense.ProductID = ProductID Then
                    'Surprise....
                    AlreadyAllocated = True
                    AllocationSuccessfull = True
                    Exit For
                End If
            Next CurrentLicense

            'If it reaches this point, the product has not been checked out.
            If AlreadyAllocated = False Then

                'First check if the ProductID is available (and if there is enough available for use)
                For Each IndivLicense As AvailableLicense In _AvailableLicenses
                    If IndivLicense.ProductID = ProductID Then
                        If IndivLicense.CurrentUsage < IndivLicense.MaxUsage Then

                            'Register the license checkout.
                            _AvailableLicenses.Remove(IndivLicense)
                            IndivLicense.CurrentUsage += 1
                            _AvailableLicenses.Add(IndivLicense)
                            AllocationSuccessfull = True

                            'Checkout the license.
                            Dim strNewCurrentLicense As CurrentLicense = New CurrentLicense()
                            strNewCurrentLicense.CheckoutTime = Now
                            strNewCurrentLicense.LastHeartbeatTime = Now
                            strNewCurrentLicense.ProductID = ProductID
                            strNewCurrentLicense.RemoteAddress = MachineID.ToUpper()
                            _CurrentLicenses.Add(strNewCurrentLicense)

                            Exit For
                        End If
                    End If
                Next IndivLicense
            End If
        Catch ex As Exception
            RaiseEvent LogEvent("Exception occured in RequestLicense. Description=" & ex.Message & vbCrLf & ex.StackTrace)
            AllocationSuccessfull = False
        End Try

        _ThreadLocked = False
        Return AllocationSuccessfull

    End Function

    Public Function GetActiveUsers(ByVal ProductName As String) As CurrentLicense()
        'Returns the current licenses checked out for a particular product
        Dim ProductID As Long
        For Each IndivLicense As AvailableLicense In _AvailableLicenses
            If IndivLicense.ProductName = ProductName Then
                ProductID = IndivLicense.ProductID
                Exit For
            End If
        Next IndivLicense

        Dim ReturnList As New List(Of CurrentLicense)
        If ProductID <> 0 Then
            For Each currLicense As CurrentLicense In _CurrentLicenses
                If currLicense.ProductID = ProductID Then
                    ReturnList.Add(currLicense)
                End If
            Next
        End If

        Return ReturnList.ToArray

    End Function

    Public Function ReleaseLicense(ByVal MachineID As String, ByVal ProductID As Long) As Boolean
        Dim DeallocationSuccessfull As Boolean = False

        'ThreadLock
        Do While _ThreadLocked = True
            'Threadlock has been activated.
            Do While _ThreadLocked = True And _ThreadLockTime > Now
                System.Threading.Thread.Sleep(50)
            Loop
            'Check to see if we've broken through the threadlock due to stale lock.
            If _ThreadLocked = True Then
                RaiseEvent LogEvent("Threadlock stuck past timeout.")
                _ThreadLocked = False
            Else
                'Proceed
            End If
        Loop

        _ThreadLocked = True
        _ThreadLockTime = Now.AddSeconds(1)

        Try
            MachineID = MachineID.ToUpper()

            'First check to see if the product has been checked out. If 
            'so, decrement its usage and remove it from the current list.
            For Each CurrentLicense As CurrentLicense In _CurrentLicenses
                If CurrentLicense.ProductID = ProductID AndAlso _
                CurrentLicense.RemoteAddress = MachineID.ToUpper Then
                    _CurrentLicenses.Remove(CurrentLicense)
                    Exit For
                End If
            Next CurrentLicense

            'Find the license listing and decrement its counter.
            For Each IndivLicense As AvailableLicense In _AvailableLicenses
                If IndivLicense.ProductID = ProductID Then
                    If IndivLicense.CurrentUsage > 0 Then

                        'Register the license release.
                        _AvailableLicenses.Remove(IndivLicense)
                        IndivLicense.CurrentUsage -= 1
                        _AvailableLicenses.Add(IndivLicense)
                        DeallocationSuccessfull = True

                        Exit For
                    End If
                End If
            Next IndivLicense
        Catch ex As Exception
            RaiseEvent LogEvent("Exception occured in ReleaseLicense. Description=" & ex.Message & vbCrLf & ex.StackTrace)
            DeallocationSuccessfull = False
        End Try

        _ThreadLocked = False
        Return DeallocationSuccessfull

    End Function

    Public Function GetLicensedProducts() As String()
        Dim ReturnString As New List(Of String)
        For Each IndivLicense As LicenseData In _Licenses
            If Not IndivLicense.myProductID = Nothing Then
                ReturnString.Add(LookupProductCode(IndivLicense.myProductID))
            End If
        Next IndivLicense
        Return ReturnString.ToArray
    End Function

    Public Function GetLicenseData(ByVal ProductName As String) As AvailableLicense
        'Returns the product's license information as passed from a remote machine.

        Dim ValueFound As Boolean = False
        For Each IndivLicense As AvailableLicense In _AvailableLicenses
            If IndivLicense.ProductName = ProductName Then
                RaiseEvent LogEvent("Returning license data for: " & IndivLicense.ProductName & _
                                    " for " & IndivLicense.MaxUsage.ToString & " users")
                ValueFound = True
                Return IndivLicense
            End If
        Next

        If ValueFound = False Then
            return Nothing
        End If

    End Function

    Public Function GetLicenseDetails(ByVal ProductName As String) As LicenseData
        'Returns the feature and license information as passed from a remote machine.

        Dim ValueFound As Boolean = False
        Dim LicenseData As AvailableLicense = GetLicenseData(ProductName)

        If LicenseData.ProductID <> 0 Then
            For Each IndivLicense As LicenseData In _Licenses
                If IndivLicense.myProductID = LicenseData.ProductID Then
                    RaiseEvent LogEvent("Returning license details for: " & ProductName)
                    ValueFound = True
                    Return IndivLicense
                End If
            Next IndivLicense
        End If

        If ValueFound = False Then
            Return Nothing
        End If

    End Function

#Region "License Management: Adding, Removing, Updating"
    Public Function UpdateHeartbeat(ByVal ProductID As Long, _
    ByVal MachineID As String) As Boolean
        'Called every so often by the remote machine to inform the License 
        'Server that it is still using its license.

        Dim DataChanged As Boolean = False

        For Each CurrLicense As CurrentLicense In _CurrentLicenses
            If CurrLicense.RemoteAddress = MachineID AndAlso _
            CurrLicense.ProductID = ProductID Then
                _CurrentLicenses.Remove(CurrLicense)
                CurrLicense.LastHeartbeatTime = Now
                _CurrentLicenses.Add(CurrLicense)
                DataChanged = True
                Exit For
            End If
        Next CurrLicense

        Return DataChanged

    End Function

    Public Function StoreLicense(ByVal LicenseKey As String) As Boolean
        'Writes the new License to the licenses.dat file
        '(Assuming that the License Key has been validated)
        Try
            If IO.File.Exists(_RootFolder & "licenses.dat") Then
                'We must read in the current file, and copy it to write
                'the output file.
                If IO.File.Exists(_RootFolder & "licenses.bak") Then
                    IO.File.Delete(_RootFolder & "licenses.bak")
                End If
                'Make a current backup of the licensing data
                IO.File.Copy(_RootFolder & "licenses.dat", _RootFolder & "licenses.bak")
                'Remove the prior licensing info.
                IO.File.Delete(_RootFolder & "licenses.dat")

                Dim filIn As New IO.StreamReader(_RootFolder & "licenses.bak")
                Dim filOut As New IO.StreamWriter(_RootFolder & "licenses.dat")
                Dim strCurrentString As String
                Do Until filIn.EndOfStream
                    strCurrentString = filIn.ReadLine
                    filOut.WriteLine(strCurrentString)
                Loop
                filIn.Close()
                filIn.Dispose()

                'Write the new license.
                filOut.WriteLine(LicenseKey)
                filOut.Flush()
                filOut.Dispose()
                Return True
            Else
                Dim filOut As New IO.StreamWriter(_RootFolder & "licenses.dat")
                filOut.WriteLine(LicenseKey)
                filOut.Flush()
                filOut.Close()
                filOut.Dispose()
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RemoveLicense(ByVal ProductName As String) As Boolean
        '(Assuming that the License Key has been validated)
        Dim RemoveSuccess As Boolean = False

        Dim ProductID As Long
        For Each IndivLicense As AvailableLicense In _AvailableLicenses
            If IndivLicense.ProductName = ProductName Then
                _AvailableLicenses.Remove(IndivLicense)
                RemoveSuccess = True
                ProductID = IndivLicense.ProductID
                Exit For
            End If
        Next IndivLicense

        If RemoveSuccess = True And ProductID > 0 Then
            'Remove the licensing string in memory.
            For Each IndivLicense As LicenseData In _Licenses
                If IndivLicense.myProductID = ProductID Then
                    _Licenses.Remove(IndivLicense)
                    Exit For
                End If
            Next IndivLicense

            'Remove the licensing string in file.
            Try
                If IO.File.Exists(_RootFolder & "licenses.bak") Then
                    IO.File.Delete(_RootFolder & "licenses.bak")
                End If
                'Make a current backup of the licensing data
                IO.File.Copy(_RootFolder & "licenses.dat", _RootFolder & "licenses.bak")
                'Remove the prior licensing info.
                IO.File.Delete(_RootFolder & "licenses.dat")

                'Write a new, pristine licensing file with all other valid keys. (essentially a copy
                'of the licenses in memory).

                Using filOut As New IO.StreamWriter(_RootFolder & "licenses.dat", False)
                    For Each IndivLicense As LicenseData In _Licenses
                        filOut.WriteLine(IndivLicense.myLicenseKey)
                    Next
                    filOut.Flush()
                End Using

                Return True

            Catch ex As Exception
                Return False
            End Try

        End If
    End Function
    Public Function GetLicenseString(ByVal ProductId As Long) As String
        'Returns the block of License information in an encrypted manner
        'which can be sent to clients.
        RaiseEvent LogEvent("Getting license string for ProductID: " & ProductId.ToString)
        Dim ReturnString As String = ""
        For Each IndivLicense As LicenseData In _Licenses
            If IndivLicense.myProductID = ProductId Then
                RaiseEvent LogEvent("Returning License Information: " & IndivLicense.myLicenseKey)
                ReturnString = IndivLicense.myLicenseKey
                Exit For
            End If
        Next IndivLicense
        Return ReturnString
    End Function


    Public Function AddLicense(ByVal LicenseKey As String) As Boolean
        'Adds a license to the current list of available licenses once validated.
        Dim CurrLicense As LicenseData = Decypher(LicenseKey)
        If Not CurrLicense.myProductID = Nothing Then
            'Store the log data in the current LicenseString.
            CurrLicense.myLicenseKey = LicenseKey

            'Add the license to the available licenses.
            Dim CurrAvailableLicense As AvailableLicense
            CurrAvailableLicense.ProductName = LookupProductCode(CurrLicense.myProductID)
            CurrAvailableLicense.ProductID = CurrLicense.myProductID
            CurrAvailableLicense.CurrentUsage = 0
            CurrAvailableLicense.MaxUsage = CurrLicense.AllowedUserCount

            If Not CurrLicense.bIsRegistered Then
                'Is an Eval Key
                If CurrLicense.EvalNeverExpires = False Then
                    'Expirable Eval License
                    CurrAvailableLicense.ExpirationDate = CurrLicense.ExpireDate
                Else
                    'Non-expiring Eval License
                    CurrAvailableLicense.ExpirationDate = Date.MaxValue
                End If
            Else
                'Is a Registered Key
                CurrAvailableLicense.ExpirationDate = Date.MaxValue
            End If

            'Ensure we aren't already adding the licensing.
            For Each checkLicense As AvailableLicense In _AvailableLicenses
                If checkLicense.ProductID = CurrLicense.myProductID Then
                    Throw New Exception("Duplicate License Already Found.")
                End If
            Next

            _AvailableLicenses.Add(CurrAvailableLicense)
            _Licenses.Add(CurrLicense)
            RaiseEvent LogEvent("  -> License contains " & CurrLicense.FeatureCount.ToString & " features")

            Return True
        Else
            Return False
        End If
    End Function

#End Region

#End Region

#Region "Private Methods"

    Public Function LookupProductCode(ByVal ProductID As String) As String
        'Returns the plain text product name of a particular product.

        'A simple lookup of the productID.
        Select Case ProductID
            Case "402958"
                Return "ApplicationXtender Utilities"
            Case "231618"
                Return "AX Linking Utility"
            Case "221587"
                Return "ApplicationXtender Audit Reporting"
            Case "211422"
                Return "Migration Master Premium"
            Case "13903"
                Return "Wise Office"
            Case "161137"
                Return "AX Auditing and Retention"
            Case Else
                Return "Unknown Application"
        End Select
    End Function

    Private Function Decypher(ByVal CryptedString As String) As LicenseData
        'Take the output from the Generate Function and 
        'reinterpret it as meaningful data such as the 
        'installation date, time, etc.
        On Error GoTo EndFunction
        Dim retVar As clsLicenseManagement.LicenseData

        retVar.bIsEvalLicense = True
        retVar.bIsFirstInstall = True
        retVar.bIsRegistered = False
        retVar.EvalNeverExpires = False

        retVar.ExpireDate = Now.AddDays(30)
        retVar.FeatureCount = 0
        retVar.myInstallDate = Now
        retVar.myLicenseKey = ""
        ReDim retVar.FeatureExpire(64), retVar.FeatureLicense(64), retVar.FeatureTimes(64)

        'Sometimes a hyphen is inserted to assist in reading the CDkey. This is why
        'we must first strip out our hyphens.
        CryptedString = CryptedString.Replace("-", "")

        Dim strNewString As String = BelmeTecLicensing.BelmeTec.Common.StrXOR(BelmeTecLicensing.BelmeTec.Common.HexToStr(CryptedString), "sFd91lKu432b2A")
        Dim splitValues As String() = strNewString.Split(":"c)
        If Not CDbl(splitValues(0)) = BelmeTecLicensing.BelmeTec.Common.GetMachineID() Then
            RaiseEvent LogEvent("  --> Invalid MachineID")
        Else
            retVar.myProductID = CLng(splitValues(1))

            retVar.bIsEvalLicense = CBool(splitValues(2))
            retVar.bIsRegistered = CBool(splitValues(3))
            retVar.ExpireDate = CDate(splitValues(4))
            retVar.EvalNeverExpires = CBool(splitValues(5))


            If retVar.bIsRegistered = False AndAlso Not retVar.EvalNeverExpires AndAlso retVar.ExpireDate < Now Then
                retVar.bIsEvalLicense = False
            End If
            retVar.FeatureCount = CInt(Val(splitValues(6)))

            If retVar.FeatureCount > 0 Then
                ReDim retVar.FeatureExpire(retVar.FeatureCount - 1)
                ReDim retVar.FeatureLicense(retVar.FeatureCount - 1)
                ReDim retVar.FeatureTimes(retVar.FeatureCount - 1)
                ReDim retVar.Features(retVar.FeatureCount - 1)
                Dim loopVar As Integer

                For loopVar = 0 To retVar.FeatureCount - 1
                    Dim strFeature As String() = Split(splitValues(7 + loopVar), "|")
                    retVar.Features(loopVar) = strFeature(0)
                    retVar.FeatureLicense(loopVar) = CLng(strFeature(1))
                    retVar.FeatureExpire(loopVar) = CDate(strFeature(2))
                    retVar.FeatureTimes(loopVar) = CLng(Val(strFeature(3)))
                    RaiseEvent LogEvent("  --> Found feature: " & strFeature(0))
                Next

                'Check to see if we have the license for the "networklicense" feature
                'A remote machine can request any other feature, assuming that they all
                'check out the license as well.
                If retVar.Features.Contains("NetworkLicense") Then
                    Dim loopVar2 As Short
                    'Cycle through the list of features one more and pick out the User Count
                    For loopVar2 = 0 To CShort(retVar.FeatureCount)
                        If retVar.Features(loopVar2) = "NetworkLicense" Then
                            retVar.AllowedUserCount = retVar.FeatureTimes(loopVar2)
                            Exit For
                        End If
                    Next loopVar2
                    RaiseEvent LogEvent("  --> Valid license found for " & retVar.AllowedUserCount.ToString & " users.")
                Else
                    RaiseEvent LogEvent("  --> Network License not found within key.")
                    retVar = Nothing
                End If
            Else
                RaiseEvent LogEvent("  --> No license features found.")
                retVar = Nothing
            End If
        End If

        Decypher = retVar
        Exit Function

EndFunction:
        RaiseEvent LogEvent("  --> Error parsing key. Description=" & Err.Description)
        Resume Next
    End Function

#End Region

End Class
