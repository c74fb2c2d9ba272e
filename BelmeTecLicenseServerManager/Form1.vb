' Runs a Windows Forms console for a license server reached over TCP. Connection settings are read
' from an ini file beside the executable on load and saved by Button1. Every command handler
' builds a colon-separated request, sends it through SendRequest, and uses the rest of the reply
' only when its first token is the server tag. _DataMode records which list ListView1 currently
' shows, and SetupInterface sets the buttons to match it. The product picked in the product list
' is kept in _SelectedProduct and reused by the user and settings commands, so a product must be
' listed and selected before those lists can be reached.
Imports System.IO
Imports System.Net.Sockets
Imports System.Net

Public Class Form1

	''' <summary>
	''' Values the code uses: -1 no connection, 0 set briefly after a successful connect, 1 product
	''' list, 2 active users list, 3 settings list. SetupInterface and
	''' ListView1_SelectedIndexChanged branch on it.
	''' </summary>
	Private _DataMode As Integer = -1 'ENUM: settings, products, users

	'**********************************************************************
	' If any settings are selected, this is 
	' the name of the setting selected in the list
	'**********************************************************************
	Private _SelectedProduct As String
	''' <summary>
	''' Settings name picked in mode 3. The view, delete and clone requests send it together with
	''' _SelectedProduct.
	''' </summary>
	Private _SelectedSettings As String
	Private _SelectedUser As String

    ' The saved connection settings, beside the exe: read on load, written by Save.
    Private ReadOnly Property ManagerIniFile() As String
        Get
            ' TrimEnd keeps exactly one backslash between the folder and the file name, whether or
            ' not the directory path already ends with one.
            Return My.Application.Info.DirectoryPath.TrimEnd("\"c) & "\manager.ini"
        End Get
    End Property

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strLine As String
        Dim arrayTokens() As String

        ' ToString(3) gives major.minor.build, e.g. "v1.2.3".
        Me.Text = "BelmeTec License Server Manager v" & My.Application.Info.Version.ToString(3)

        ' The local machine is the default host, replaced below if the ini file holds a
        ' SERVERADDRESS line.
        txtServerName.Text = My.Computer.Name

		' Read the saved ini file.
		If File.Exists(ManagerIniFile) AndAlso FileLen(ManagerIniFile) > 0 Then
			Using sr As New StreamReader(ManagerIniFile)
				Do While Not sr.EndOfStream
					strLine = sr.ReadLine()
					strLine = strLine.TrimStart()
					' Lines starting with an apostrophe, once leading blanks are trimmed, are
					' treated as comments and skipped.
					If (Not strLine.StartsWith("'")) Then
						arrayTokens = strLine.Split("="c)
						' Keys are uppercased before matching, so "ServerPort=5000" as written by
						' Button1_Click puts 5000 in the port box. A blank line or an unknown key
						' matches no case and is ignored.
						Select Case arrayTokens(0).ToUpper()
							Case "SERVERADDRESS"
								txtServerName.Text = arrayTokens(1).TrimStart()
							Case "SERVERPORT"
								txtServerPort.Text = arrayTokens(1).TrimStart()
							Case "SERVERPUBLICKEY"
								txtPublicKey.Text = arrayTokens(1).TrimStart()
						End Select
					End If
				Loop
			End Using
		End If

	End Sub

	Private Sub cmdConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConnect.Click
		Dim strResponse As String
		Dim arrayResponseTokens() As String

        ' The reply is expected as "tag:version". A failure string from SendRequest has a
        ' different first token, so it falls through to the Else branch.
        strResponse = SendRequest("GetVersion")

        arrayResponseTokens = strResponse.Split(":"c)
		If arrayResponseTokens(0) = "BelmeTecLicenseServer" Then

			TextBox1.Text = "Sucessfully connected to server. Version=" & arrayResponseTokens(1) & vbCrLf
            strResponse = SendRequest("GetMachineID")
            arrayResponseTokens = strResponse.Split(":"c)

            TextBox1.Text &= "MachineID=" & arrayResponseTokens(1) & vbCrLf

            ' Mode 0 lasts only until the product list below replaces it, with 1 on success or -1
            ' on failure.
            _DataMode = 0

        Else
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
        End If
        ListView1.Items.Clear()
        ListView1.Columns.Clear()

        ' Loading the product list sets the final mode and button states for both outcomes of the
        ' connect.
        Call cmdListProducts_Click(sender, e)
    End Sub

    Private Sub SetupInterface()

        ' Only Enabled flags change here, plus clearing the list in mode -1. The server is never
        ' contacted, so callers must set _DataMode before calling.
        Select Case _DataMode

            Case -1 'no connection
                ListView1.Items.Clear()
                ListView1.Groups.Clear()

                'User Commands
                cmdAddLicense.Enabled = False

                'Product Commands
                cmdRemoveLicense.Enabled = False

                'settings commands
                cmdDeleteSettings.Enabled = False
                cmdCloneSettings.Enabled = False

                'list commands
                cmdListSettings.Enabled = False
                cmdListUsers.Enabled = False
                cmdViewSettings.Enabled = False

            Case 1 'product list
                'User Commands
                cmdAddLicense.Enabled = True

                'Product Commands
                cmdRemoveLicense.Enabled = False

                'settings commands
                cmdDeleteSettings.Enabled = False
                cmdCloneSettings.Enabled = False

                'list commands
                If _SelectedProduct Is Nothing OrElse (_SelectedProduct.Length <= 0) Then
                    cmdListSettings.Enabled = False
                    cmdListUsers.Enabled = False
                Else
                    cmdListSettings.Enabled = True
                    cmdListUsers.Enabled = True
                End If

                cmdViewSettings.Enabled = False
                cmdListProducts.Enabled = True

            Case 2 'active users list
                'User Commands
                cmdAddLicense.Enabled = True

                'Product Commands
                cmdRemoveLicense.Enabled = False

                'settings commands
                cmdDeleteSettings.Enabled = False
                cmdCloneSettings.Enabled = False

                'list commands
                cmdListSettings.Enabled = False
                cmdListUsers.Enabled = True
                cmdViewSettings.Enabled = False
                cmdListProducts.Enabled = True

            Case 3 'settings list
                'User Commands
                cmdAddLicense.Enabled = True

                'Product Commands
                cmdRemoveLicense.Enabled = False

                'settings commands
                cmdDeleteSettings.Enabled = False
                cmdCloneSettings.Enabled = False

                'list commands
                cmdListSettings.Enabled = True
                cmdListUsers.Enabled = False
                cmdViewSettings.Enabled = False
                cmdListProducts.Enabled = True

            Case Else
                Debug.Assert(False) 'should never be here

        End Select

    End Sub

	''' <summary>
	''' Opens one connection per command and returns the whole reply text. On any exception it
	''' instead returns a string beginning "Failed to send network request." Callers detect that
	''' case because its first ':' token is never the server tag.
	''' </summary>
	Private Function SendRequest(ByVal Data As String) As String
		Dim hIPAddress As IPAddress = Nothing
		Dim response() As Byte
		Dim iBytesRead As Integer
		Dim ipe As IPEndPoint
		Dim iphe As IPHostEntry
		Dim objSocket As Socket = Nothing
		Dim ipCandidate As IPAddress

		Try
			' Prepare data to send.
			Data = "BelmeTecLicenseServer:" & Me.txtPublicKey.Text & ":" & Data

			' Send data.
			iphe = Dns.GetHostEntry(txtServerName.Text)

			' The socket below is created for InterNetwork, so only the first IPv4 address
			' returned by DNS is used.
			For Each ipCandidate In iphe.AddressList
				If ipCandidate.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
					hIPAddress = ipCandidate
					Exit For
				End If
			Next

			If hIPAddress Is Nothing Then
				Throw New Exception("Could not resolve IP4 address for specified host. Is IP4 enabled?")
			End If

			' Integer.Parse throws on a non-numeric port box, and the Catch turns that into the
			' failure string.
			ipe = New IPEndPoint(hIPAddress, Integer.Parse(txtServerPort.Text))

			objSocket = New Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)

			objSocket.Connect(ipe)
			' Encoding.ASCII sends any non-ASCII character in the key or command as '?'.
			objSocket.Send(System.Text.Encoding.ASCII.GetBytes(Data))

			' Each Poll waits 10000 microseconds (10 ms). DoEvents between passes keeps the form
			' responsive, and there is no overall limit, so the loop waits until data arrives or
			' the server closes.
			While Not objSocket.Poll(10000, SelectMode.SelectRead)
				Application.DoEvents()
			End While

			' Poll also reports readable when the peer closes the connection, so zero available
			' bytes here means the server answered nothing.
			If objSocket.Available > 0 Then
				' ReDim takes an upper bound, so the buffer is one byte longer than Available.
				' Only the iBytesRead bytes actually received are decoded. The server closes the
				' connection after its answer, so the parts are read until Receive returns 0.
				Do
					ReDim response(objSocket.Available)
					iBytesRead = objSocket.Receive(response)
					SendRequest &= System.Text.Encoding.ASCII.GetString(response, 0, iBytesRead)
				Loop While iBytesRead > 0
			Else
				Throw New Exception("The server closed the connection without an answer.")
			End If

			objSocket.Disconnect(True)
		Catch ex As Exception
			SendRequest = "Failed to send network request. Description=" & ex.Message
		Finally
			' Close runs on both success and failure. objSocket is Nothing only if the exception
			' came before the socket was created.
			If objSocket IsNot Nothing Then objSocket.Close()
		End Try
    End Function

    ''' <summary>
    ''' Keeps the selection fields in step with ListView1 and enables the buttons that need exactly
    ''' one selected row. With zero or several rows the stored name is cleared. Modes -1 and 0 match
    ''' no case, so selections then change nothing.
    ''' </summary>
    Private Sub ListView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged

        Select Case _DataMode

            Case 1
                If ListView1.SelectedItems.Count <> 1 Then
                    _SelectedProduct = ""
                    Me.cmdRemoveLicense.Enabled = False
                    Me.cmdListUsers.Enabled = False
                    Me.cmdListSettings.Enabled = False
                Else
                    _SelectedProduct = ListView1.SelectedItems(0).Text

                    Me.cmdRemoveLicense.Enabled = True
                    Me.cmdListUsers.Enabled = True
                    Me.cmdListSettings.Enabled = True
                End If

            Case 2
                If ListView1.SelectedItems.Count <> 1 Then
                    _SelectedUser = ""
                Else
                    _SelectedUser = ListView1.SelectedItems(0).Text
                End If

            Case 3
                _SelectedSettings = ""
                If ListView1.SelectedItems.Count = 1 Then
                    _SelectedSettings = ListView1.SelectedItems(0).Text
                    Me.cmdCloneSettings.Enabled = True
                    Me.cmdDeleteSettings.Enabled = True
                    Me.cmdViewSettings.Enabled = True
                Else
                    Me.cmdCloneSettings.Enabled = False
                    Me.cmdDeleteSettings.Enabled = False
                    Me.cmdViewSettings.Enabled = False
                End If

        End Select
	End Sub


	Private Sub cmdListProducts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdListProducts.Click
		Dim strResponse As String
        Dim arrayResponseTokens() As String
        Dim arrayProductInfoTokens() As String
        Dim i As Int16   'Using end Int16 here as that is as large as we would expect any of these numbers to grow.

		' Expected reply is "tag:ProdA:ProdB". RemoveEmptyEntries drops blank tokens, so a reply
		' of "tag:" yields only the tag and adds no rows.
		strResponse = SendRequest("GetLicensedProducts")

		arrayResponseTokens = strResponse.Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)

		' Clearing here means every reload of the product list, including those after adding or
		' removing a license, starts with nothing selected.
		_SelectedProduct = ""
		_SelectedSettings = ""
		_SelectedUser = ""

        If arrayResponseTokens(0) = "BelmeTecLicenseServer" Then
            _DataMode = 1
            SetupInterface()

            ListView1.Items.Clear()
            ListView1.Columns.Clear()

            ListView1.Columns.Add("Product", 140, HorizontalAlignment.Left)
            ListView1.Columns.Add("# Active Users", 100, HorizontalAlignment.Center)
            ListView1.Columns.Add("Total # Licenses", 100, HorizontalAlignment.Center)
            ListView1.Columns.Add("Expire Date", 80, HorizontalAlignment.Left)

            ' Token 0 is the tag, so products start at index 1. Each product costs a further
            ' GetLicenseData round trip, so three products mean four requests.
            For i = 1 To arrayResponseTokens.Count - 1
                Dim mylvi As New System.Windows.Forms.ListViewItem(arrayResponseTokens(i))

                ' Tag and Name both hold the product's 1-based position in the reply.
                mylvi.Tag = i.ToString
                mylvi.Name = i.ToString

                strResponse = SendRequest("GetLicenseData:" & arrayResponseTokens(i))

                arrayProductInfoTokens = strResponse.Split(":"c)

                ' A failed detail request still adds the row, with INVALID in all three data
                ' columns.
                If arrayProductInfoTokens(0) <> "BelmeTecLicenseServer" Then
                    mylvi.SubItems.Add("INVALID")
                    mylvi.SubItems.Add("INVALID")
                    mylvi.SubItems.Add("INVALID")
                Else
                    ' Reply tokens are tag, 1, expire date, active users, total licenses. For
                    ' "BelmeTecLicenseServer:x:D:A:T" the row shows A, then T, then D, which
                    ' matches the column order added above.
                    mylvi.SubItems.Add(arrayProductInfoTokens(3))
                    mylvi.SubItems.Add(arrayProductInfoTokens(4))
                    mylvi.SubItems.Add(arrayProductInfoTokens(2))
                End If
                ListView1.Items.Add(mylvi)
            Next
        Else
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()
        End If
    End Sub

    Private Sub cmdRemoveLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveLicense.Click
		Dim strResponse As String
		Dim arrayResponseTokens() As String

        ' This button is enabled only in mode 1 with exactly one row selected, which is what
        ' guarantees SelectedItems(0) exists.
        strResponse = SendRequest("RemoveLicense:" & ListView1.SelectedItems(0).Text)

        arrayResponseTokens = strResponse.Split(":"c)

        If arrayResponseTokens(0) = "BelmeTecLicenseServer" Then
            ' Any second token other than "Success" is shown after "Returned ".
            MsgBox(If(arrayResponseTokens(1) = "Success", "License has been removed.", "Returned " & arrayResponseTokens(1)))

            ' Reloading the products shows the new counts and clears the selection.
            Call cmdListProducts_Click(sender, e)
        Else
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()

        End If
    End Sub

	Private Sub cmdListSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdListSettings.Click
        Dim strResponse As String
        Dim arrayResponseTokens() As String
        Dim i As Int16
        Dim mylvi As System.Windows.Forms.ListViewItem

        If _DataMode <> 1 AndAlso (_SelectedProduct Is Nothing OrElse _SelectedProduct.Length = 0) Then
			MsgBox("You must first select a product.")
			Exit Sub
		End If

		' A reply of "tag:name1:name2" becomes one row per name, starting from index 1, after
		' empty tokens are dropped.
		strResponse = SendRequest("GetListOfSettings:" & _SelectedProduct)

		arrayResponseTokens = strResponse.Split(New Char() {":"c}, StringSplitOptions.RemoveEmptyEntries)

		If arrayResponseTokens(0) <> "BelmeTecLicenseServer" Then
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()

			Exit Sub
		End If

		' The mode is set before SetupInterface so the settings buttons match the new list. Clone,
		' delete and view stay off until the selection handler sees a single row.
		_DataMode = 3

        SetupInterface()

        ListView1.Items.Clear()
		ListView1.Columns.Clear()

        ListView1.Columns.Add("Settings Name", 500, HorizontalAlignment.Left)

        TextBox1.Text = "Listing settings for: " & _SelectedProduct

        For i = 1 To arrayResponseTokens.Count - 1

            mylvi = New System.Windows.Forms.ListViewItem(arrayResponseTokens(i))

            ListView1.Items.Add(mylvi)

        Next

	End Sub

	Private Sub cmdDeleteSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteSettings.Click
		Dim strResponse As String
		Dim arrayResponseTokens() As String

        ' Both conditions are needed: the mode ensures _SelectedSettings refers to a settings row,
        ' and the count ensures exactly one was picked.
        If _DataMode <> 3 OrElse ListView1.SelectedItems.Count <> 1 Then
			MsgBox("You must first select a setting to delete.")
			Exit Sub
		End If

		' _SelectedSettings was stored by the selection handler in mode 3 from the single selected
		' row.
		strResponse = SendRequest("DeleteSettings:" & _SelectedProduct & ":" & _SelectedSettings)

		arrayResponseTokens = strResponse.Split(":"c)

		If arrayResponseTokens(0) <> "BelmeTecLicenseServer" Then
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()
            Exit Sub
        End If

        ' The second reply token is shown as the outcome, and the list is left as displayed.
        TextBox1.Text = arrayResponseTokens(1)

    End Sub

    Private Sub cmdListUsers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdListUsers.Click
        Dim strResponse As String
        Dim arrayResponseTokens() As String
        Dim i As Integer

        ' Allowed from the product list or an already shown user list, since both leave
        ' _SelectedProduct set.
        If (_DataMode <> 1 And _DataMode <> 2) OrElse (_SelectedProduct Is Nothing) OrElse (_SelectedProduct.Length <= 0) Then
            MsgBox("You must select a product to view active users.")
            Exit Sub
        End If

        strResponse = SendRequest("GetActiveUsers:" & _SelectedProduct)

		arrayResponseTokens = strResponse.Split(":"c)

		If arrayResponseTokens(0) <> "BelmeTecLicenseServer" Then
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()
            Exit Sub
        End If

        _DataMode = 2

        SetupInterface()

        'Display the result.
        TextBox1.Text = "Active users for: " & _SelectedProduct

        ListView1.Items.Clear()
		ListView1.Columns.Clear()

        ListView1.Columns.Add("User Name", 100)
		ListView1.Columns.Add("Data Aquired", 150)
		ListView1.Columns.Add("Last Checkin", 150)

		Dim dataTokens() As String

		' Each token is "name~acquired~lastcheckin"; e.g. "ann~t1~t2" gives one row with those
		' three columns. A token with fewer than three '~' fields is skipped.
		For i = 1 To arrayResponseTokens.Count - 1
			dataTokens = arrayResponseTokens(i).Split("~"c)

			If dataTokens.Count > 2 Then
				' Create the item that will be added to the list view.
				Dim myDataLVI As New System.Windows.Forms.ListViewItem(dataTokens(0))

				myDataLVI.SubItems.Add(dataTokens(1))
				myDataLVI.SubItems.Add(dataTokens(2))

				ListView1.Items.Add(myDataLVI)
			End If
		Next
	End Sub

	Private Sub cmdViewSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewSettings.Click
		Dim strResponse As String
		Dim arrayResponseTokens() As String

		' Check that the user has selected exactly 1 item.
		If _DataMode <> 3 OrElse ListView1.SelectedItems.Count <> 1 Then
			MsgBox("You must first select a setting to view.")
			Exit Sub
		End If

		strResponse = SendRequest("GetSettings:" & _SelectedProduct & ":" & _SelectedSettings)

		' At most 3 tokens, so a ':' in the settings text stays in the data.
		arrayResponseTokens = strResponse.Split(New Char() {":"c}, 3)

		If arrayResponseTokens(0) <> "BelmeTecLicenseServer" Then
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()
            Exit Sub
        End If

        ' For a reply of "tag:OK:a=1:b=2" this shows "Returned OK. Data=a=1:b=2".
        TextBox1.Text = "Returned " & arrayResponseTokens(1) & ". Data=" & arrayResponseTokens(2)
    End Sub

    Private Sub cmdCloneSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCloneSettings.Click
        Dim strResponse As String
        Dim arrayResponseTokens() As String
        Dim strNewSettings As String

        If _DataMode <> 3 OrElse ListView1.SelectedItems.Count <> 1 Then
            MsgBox("You must first select a setting to clone.")
            Exit Sub
        End If

        ' InputBox returns an empty string on Cancel, so cancelling and entering nothing both exit
        ' before any request is sent.
        strNewSettings = InputBox("Please enter the name of the new settings.", "Clone Settings", "")
        If (strNewSettings Is Nothing) OrElse (strNewSettings.Length <= 0) Then Exit Sub
        strResponse = SendRequest("CloneSettings:" & _SelectedProduct & ":" & _SelectedSettings & ":" & strNewSettings)

        arrayResponseTokens = strResponse.Split(":"c)

        If arrayResponseTokens(0) <> "BelmeTecLicenseServer" Then
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()
            Exit Sub
        End If

        TextBox1.Text = arrayResponseTokens(1)

        ' Reloading the settings list shows the new clone. It reuses _SelectedProduct, which this
        ' handler leaves unchanged.
        Call cmdListSettings_Click(sender, e)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Append is False, so the file is rewritten with the three keys in the "Key=value" form
        ' that Form1_Load parses.
        Using sw As New StreamWriter(ManagerIniFile, False)
            sw.WriteLine("ServerAddress=" & txtServerName.Text)
            sw.WriteLine("ServerPort=" & txtServerPort.Text)
            sw.WriteLine("ServerPublicKey=" & txtPublicKey.Text)
        End Using
    End Sub

    Private Sub cmdAddLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddLicense.Click
        Dim strResponse As String
        Dim arrayResponseTokens() As String
        Dim strNewLicense As String

        ' As with cloning, Cancel returns an empty string and exits without contacting the server.
        strNewLicense = InputBox("Please enter your new license key.", "Add New License", "")
        If (strNewLicense Is Nothing) OrElse (strNewLicense.Length <= 0) Then Exit Sub
		strResponse = SendRequest("AddLicense:" & strNewLicense)

        arrayResponseTokens = strResponse.Split(":"c)

        If arrayResponseTokens(0) <> "BelmeTecLicenseServer" Then
            TextBox1.Text = "Failed to find license server at above address."
            _DataMode = -1
            SetupInterface()
            Exit Sub
        End If

        ' Only the second reply token is shown. The product list is then reloaded, which also
        ' clears any selection.
        TextBox1.Text = "Returned " & arrayResponseTokens(1)

        'Update the License manager with whatever other info we need.
        Call cmdListProducts_Click(sender, e)

    End Sub

End Class
