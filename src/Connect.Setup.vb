' Sets up the Outlook add-in: it reads settings from gogo.ini, loads or registers user credentials
' kept in userinfo.txt, and finds or creates the folders that filtered mail is moved to. Every
' file is opened by a relative name after ChangeToAppData has made the app-data directory current.
' On connection the Outlook application object is stored. For an add-in loaded after Outlook has
' started, OnConnection calls OnStartupComplete itself, and that runs StartDebug and then
' InitHandler once. DoFolders, GetJunk and GetDeleted fill the shared hash tables. These tables
' map folder or store EntryIDs to the matching inbox.
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Core
Imports Aldalix.com.aldalix.soap

Partial Public Class Connect
	Implements Extensibility.IDTExtensibility2



	'# of top level folders in the session




	Public Sub DoFolders(ByRef inbox As Outlook.MAPIFolder, ByRef topLevel As Outlook.MAPIFolder)

		' Finds or creates the questionable and spam folders for one store and records them in the
		' shared lookup tables.
		Dim possFolder As Outlook.MAPIFolder
		Dim spamFolder As Outlook.MAPIFolder

		Dim hasposs As Boolean = False
		Dim hasspam As Boolean = False

		' Inbox subfolders are scanned first and top-level subfolders second, so a match directly
		' under the top level replaces one found under the inbox.
		For i As Integer = 1 To inbox.Folders.Count
			Dim folder As Outlook.MAPIFolder = inbox.Folders(i)
			If (folder.Name.Equals("Aldalix Questionable")) Then
				hasposs = True
				possFolder = folder
			ElseIf (folder.Name.Equals("Aldalix Spam")) Then
				hasspam = True
				spamFolder = folder
			End If
		Next
		For i As Integer = 1 To topLevel.Folders.Count
			Dim folder As Outlook.MAPIFolder = topLevel.Folders(i)
			If (folder.Name.Equals("Aldalix Questionable")) Then
				hasposs = True
				possFolder = folder
			ElseIf (folder.Name.Equals("Aldalix Spam")) Then
				hasspam = True
				spamFolder = folder
			End If
		Next

		' The folder is created under the inbox first. If Add throws, it is created under the
		' top-level folder instead, and the user is told only if both attempts fail.
		If Not (hasspam) Then
			Try
				inbox.Folders.Add("Aldalix Spam")
				spamFolder = inbox.Folders("Aldalix Spam")
			Catch caughtExcept As Exception
				Try
					topLevel.Folders.Add("Aldalix Spam")
					spamFolder = topLevel.Folders("Aldalix Spam")
				Catch caughtExcept2 As Exception
					MessageBox("Unable to create Aldalix Spam folder underneath the top level folder: " + topLevel.Name.ToString())
				End Try
			End Try
		End If

		' Uses the same inbox-then-top-level fallback as the spam folder.
		If Not hasposs Then
			Try
				inbox.Folders.Add("Aldalix Questionable")
				possFolder = inbox.Folders("Aldalix Questionable")
			Catch caughtExcept As Exception
				Try
					topLevel.Folders.Add("Aldalix Questionable")
					possFolder = topLevel.Folders("Aldalix Questionable")
				Catch caughtExcept2 As Exception
					MessageBox("Unable to create Aldalix Questionable folder underneath the top level folder: " + topLevel.Name.ToString())
				End Try
			End Try
		End If

		'the above should work

		If possFolder IsNot Nothing Then
			'hash it against the inbox on the assumption that we were in the inbox we filtered against, extremely high assumption, relys on two coinsequtive enumerations over same collection giving same ordering
			qhash.Add(topLevel.EntryID, possFolder)
			' The two tables give lookups both ways: the store's EntryID leads to the questionable
			' folder, and that folder's EntryID leads back to the inbox passed in.
			qihash.Add(possFolder.EntryID, inbox)
		Else
			debug("found no questionable folder, even after i should have added it.")
		End If

		If spamFolder IsNot Nothing Then
			'hash it against the inbox on the assumption that we were in the inbox we filtered against, extremely high assumption, relys on two coinsequtive enumerations over same collection giving same ordering
			shash.Add(topLevel.EntryID, spamFolder)
			' The spam folder is registered both ways in the same manner, in shash and sihash.
			sihash.Add(spamFolder.EntryID, inbox)
		Else
			debug("found no spam folder, even after i should have added it.")
		End If

	End Sub


	Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
		' Any error in the startup steps is skipped rather than raised to the host.
		On Error Resume Next
		' Debug setup runs first so that the debug calls that follow can reach the log file when
		' debug mode is on.
		Me.StartDebug()


		' The started flag keeps InitHandler from running twice, because OnConnection also calls
		' this method for connections made after startup.
		If (Not started) Then
			InitHandler()
		End If

		debug("startup complete")

	End Sub
	''' <summary>
	''' Reads key=value lines from gogo.ini in the app-data directory, copying the file there from
	''' installDir on first use. Keys are matched case-insensitively, and unknown keys and lines
	''' without '=' are ignored.
	''' </summary>
	Public Sub GetConfiguration()
		Me.ChangeToAppData()
		Try
			If Not IO.File.Exists("gogo.ini") Then
				' The copy source is looked up in installDir. Afterwards the current directory is
				' switched back, so the relative open below reads the copied file.
				MessageBox("Completing installation process, copying gogo.ini to " + Environment.CurrentDirectory)
				Environment.CurrentDirectory = installDir
				If Not IO.File.Exists("gogo.ini") Then
					MessageBox("Error: Can't find gogo.ini in directory " + Environment.CurrentDirectory)
					Exit Sub
				End If
				IO.File.Copy("gogo.ini", Me.applicationData + "\gogo.ini")
				Me.ChangeToAppData()

			End If

			' This is checked again because ChangeToAppData may have fallen back to the backup
			' directory, which is not where the copy was written.
			If Not IO.File.Exists("gogo.ini") Then
				MessageBox("Error: Can't find gogo.ini in directory " + Environment.CurrentDirectory)
				'can't find configuration file
			Else
				Using myStreamReader As New IO.StreamReader("gogo.ini")
					Dim line As String

					Do
						line = myStreamReader.ReadLine()
						If Not line Is Nothing Then
							' A value keeps any "=" of its own, as in a URL's query string.
							Dim parts() As String = line.Split("=".ToCharArray(), 2)

							If parts.Length >= 2 Then
								Dim key As String = parts(0)
								Dim value As String = parts(1)
								If key.ToLower.Equals("url") Then
									Me.webServiceUrl = value
									' The URL is set on the service proxy at once, so later calls
									' such as createUserHashed use it.
									service.Url = Me.webServiceUrl
									debug("web service URL (this is case sensitive): " + service.Url)
								ElseIf key.ToLower.Equals("auto2k") Then
									' Only the presence of the auto2k key matters; its value is
									' never read.
									utils = New Redemption.MAPIUtils
								ElseIf key.ToLower.Equals("exclude") Then

									' Exclude entries are stored lowercased and trimmed. An empty
									' entry, for example from a trailing comma, adds an empty
									' string.
									Dim singleFolders() As String = value.Split(","c)

									For Each singleFolder As String In singleFolders

										Dim folderName As String = singleFolder.ToLower.Trim()
										Me.excludedFolders.Add(folderName)
									Next
								ElseIf key.ToLower.Equals("include") Then
									' Each comma-separated include entry is a '#'-separated path.
									' For example, '#@Default#Inbox, Work#Reports' becomes the
									' lists [topname, 'inbox'] and ['work', 'reports'], where
									' topname is the lowered name of the default inbox's parent.
									Dim singleFolders() As String = value.Split(","c)


									For Each singleFolder As String In singleFolders
										Dim folderString As String = singleFolder.ToLower.Trim()
										If folderString.StartsWith("#") Then
											folderString = folderString.Substring(1)
										End If
										debug("folder string to include: " + folderString)
										Dim parts2() As String = folderString.Split("#"c)


										Dim singleFolder2 As New ArrayList

										For Each part As String In parts2

											' Empty segments, left by doubled or trailing '#', are
											' dropped.
											If (Not part.Equals("")) Then

												If part.Equals("@default") Then

													' The entry was lowered before this point, so
													' '@Default' matches here whatever its case.
													Dim defaultFolder As Outlook.MAPIFolder = OutlookNoEvents.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
													Dim topPar As Outlook.MAPIFolder = defaultFolder.Parent
													part = topPar.Name.ToString().ToLower()
												End If
												singleFolder2.Add(part)
											End If
										Next
										printArray(singleFolder2)
										' includedFolders holds one ArrayList of lowercase path
										' segments for each include entry.
										Me.includedFolders.Add(singleFolder2)
									Next
								End If
							End If
						End If

					Loop While Not line Is Nothing

					myStreamReader.Close()
				End Using


			End If
		Catch e As Exception
			' A failure in copying or reading is reported to the user instead of being raised. Any
			' settings read before the failure stay applied.
			MessageBox(e.ToString() + vbCrLf + e.StackTrace)
		End Try

	End Sub
	''' <summary>
	''' Loads username, email and password from userinfo.txt. A missing file sets all three to
	''' Nothing. If any of the three lines is missing, the fields keep their previous values.
	''' </summary>
	Public Sub GetDataFromFile()

		Me.ChangeToAppData()

		'first, we get the users email, username and password from the userinfo.txt file
		If Not (IO.File.Exists("userinfo.txt")) Then
			'no data found, so userinfo.txt file hasent been downloaded yet
			Me.username = Nothing
			Me.eaddress = Nothing
			Me.password = Nothing
		Else

			Dim myStreamReader As New IO.StreamReader("userinfo.txt")
			Dim usernameLine As String = Nothing
			Dim emailLine As String = Nothing
			Dim passwordLine As String = Nothing
			Dim line As String

			Do
				line = myStreamReader.ReadLine()
				' Comparing with <> Nothing treats an empty line as Nothing, so blank lines are
				' skipped, while the loop still ends only at end of file.
				If line <> Nothing Then

					If line.StartsWith("username") Then
						usernameLine = line
					ElseIf line.StartsWith("email") Then
						emailLine = line
					ElseIf line.StartsWith("password") Then
						passwordLine = line
					ElseIf line.StartsWith("multifilter") Then
						' A multifilter line only switches multiFilter on; nothing here switches
						' it off.
						multiFilter = True
						debug("multifilter is ON")

					ElseIf Not line.StartsWith("debug") Then 'ignore the debug directive
						debug("line in userinfo.txt that plugin can't handle: " + line)
					End If
				End If

			Loop While Not line Is Nothing

			myStreamReader.Close()


			If emailLine <> Nothing And usernameLine <> Nothing And passwordLine <> Nothing Then
				Dim parts() As String = emailLine.Split(":"c)
				Dim parts2() As String = usernameLine.Split(":"c)
				Dim parts3() As String = passwordLine.Split(":"c)

				If parts.Length > 1 And parts3.Length > 1 And parts2.Length > 1 Then
					Me.eaddress = parts(1)
					Me.username = parts2(1)
					Me.password = parts3(1)
				Else
					' This branch is reached when any of the three lines has no colon, and no
					' field is changed.
					MessageBox("It appears as though this is the first time you have used Aldalix.")
				End If
			End If
		End If


	End Sub

	''' <summary>
	''' Turns on file logging when userinfo.txt has a debug line whose value after the colon is
	''' exactly 'gizmo'. The log is gogodebug.txt in the app-data directory.
	''' </summary>
	Public Sub StartDebug()
		' debugOpportunity is set even when debug mode stays off or the file is absent.
		debugOpportunity = True

		'check footer in userinfo.txt to see if we are in debug mode
		Me.ChangeToAppData()
		If Not (IO.File.Exists("userinfo.txt")) Then
			'if we arent in debug mode, then no debugging pre-flag is needed, return
			Exit Sub
		End If

		Dim myStreamReader As New IO.StreamReader("userinfo.txt")

		Dim line As String
		Dim debugLine As String = Nothing
		Do
			line = myStreamReader.ReadLine()
			If line IsNot Nothing Then
				If line.StartsWith("debug") Then
					' When there are several debug lines, the last one wins.
					debugLine = line
				End If
			End If
		Loop While line IsNot Nothing

		myStreamReader.Close()

		If debugLine IsNot Nothing Then
			Dim parts() As String = debugLine.Split(":"c)
			If parts.Length > 1 Then
				If parts(1).Equals("gizmo") Then
					Me.debugmode = True


					If System.IO.File.Exists("gogodebug.txt") Then
						' The old log is deleted so that each session starts with an empty file.
						System.IO.File.Delete("gogodebug.txt")
					End If
					Me.debugWriter = IO.File.CreateText("gogodebug.txt")
					debug("debug mode is now enabled")
					debug("Running plugin version " + vMajor.ToString() + "." + vMinor.ToString() + "." + vUpdate.ToString())
					MessageBox("Debug mode is now enabled.")
				End If
			End If
		End If
		debug("finished function StartDebug()")
		' Text gathered in preDebug before this point is passed to debug only now, after any log
		' writer has been opened.
		debug(Me.preDebug + vbCrLf + "--- PreDebug Ending ---")
	End Sub

	''' <summary>
	''' Returns the current user's SMTP address as a string. When none can be found, it returns
	''' Nothing and sets halt. Redemption is tried first, and Outlook's own CurrentUser is the
	''' fallback.
	''' </summary>
	Public Function GetEmailAddress()
		Dim PR_SMTP_ADDRESS_A As Integer = &H39FE001E
		Dim PR_SMTP_ADDRESS_W As Integer = &H39FE001F

		Dim email As String = Nothing

		Try
			Try
				Dim myUser As New Redemption.SafeCurrentUser

				' For an 'EX' user, the SMTP field is read with the _A tag, then with the _W tag,
				' and only then is the plain Address used.
				If myUser.Type.Equals("SMTP") Then
					email = myUser.Address
				ElseIf myUser.Type.Equals("EX") Then
					' try PR_SMTP_ADDRESS
					Dim temp As String = CStr(myUser.Fields(PR_SMTP_ADDRESS_A))

					If Not (temp Is Nothing) Then
						If Not temp.Equals("") Then
							email = temp
						End If
					End If

					If (email Is Nothing) Then
						' otherwise try PR_SMTP_ADDRESS_W
						temp = CStr(myUser.Fields(PR_SMTP_ADDRESS_W))
						If Not (temp Is Nothing) Then
							If Not temp.Equals("") Then
								email = temp
							End If
						End If
					End If

					If (email Is Nothing) Then
						' finally, try the WAB
						email = myUser.Address
					End If
				Else
					' otherwise try the WAB
					email = myUser.Address
				End If

				' An address containing '/cn' is discarded, which sends control to the Outlook
				' route below.
				If email.IndexOf("/cn") >= 0 Then
					MessageBox("Redemption found Address: " + email)
					email = Nothing
				End If

				' Safe to call even in non-Outlook apps.
				myUser.Cleanup()
				myUser = Nothing

			Catch caughtException2 As Exception

			End Try

			' Errors from Redemption are swallowed above so that this fallback still runs.
			' 'Unknown' is treated the same as no address.
			If Not email Is Nothing Then
				If email.Equals("Unknown") Then
					' OK, Redemption failed, so try Outlook
					email = Nothing
				End If
			End If

			If email Is Nothing Then
				' The message asks the user to accept the dialog that the CurrentUser read below
				' brings up.
				MessageBox("Aldalix will now determine your email address.  Please click yes on the following dialog box to allow this action")
				Dim nSpace As Outlook.NameSpace = OutlookNoEvents.Session
				email = nSpace.CurrentUser.AddressEntry.Address

				MessageBox("Outlook found Address: " + email)

			End If

			' paranoia
			If Not email Is Nothing Then
				If email.Equals("Unknown") Then
					email = Nothing
				End If
			End If


			If (email Is Nothing) Then
				MessageBox("Sorry, but Aldalix can not figure out your email address.  This is needed to set up the program.")
				' halt is set, and CreateAccount exits when it gets this Nothing result.
				halt = True
				Return Nothing
			End If

		Catch caughtException As Exception
			MessageBox("Error 501: " + caughtException.ToString())
			If (email Is Nothing) Then
				MessageBox("Sorry, but Aldalix can not figure out your email address.  This is needed to set up the program.")
				halt = True
				Return Nothing
			End If
			' An address found before the error is still returned.
			Return email
		End Try

		Return email

	End Function


       ''' <summary>
       ''' Registers with the web service, using the email as the username and a random hashed
       ''' password. It then writes userinfo.txt and reads it back to verify it.
       ''' </summary>
       Public Sub CreateAccount()
           Try


               Dim email As String = GetEmailAddress()

               If email Is Nothing Then
                   Exit Sub
               End If
               Dim eMailLine As String = "email" + ":" + email
               password = ""

               Dim rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
               ' Each of the 16 random bytes becomes hex without zero-padding, so Hex(5) gives '5'
               ' and Hex(255) gives 'FF'. The string is therefore 16 to 32 characters long before
               ' getHash.
               Dim randomBytes() As Byte = New Byte(15) {}
               rng.GetBytes(randomBytes)
               For Each i As Byte In randomBytes
                   password = password + Hex(i)
               Next
               password = getHash(password)
               Dim passLine As String = "password" + ":" + password

               ' Timeout is 10000 milliseconds for each service call.
               service.Timeout = 10000
               username = email
               Dim usernameline As String
               If (Not (username = Nothing)) Then

                   Dim statuscode As Integer
                   Dim count As Integer = 0
                   Dim counter As Integer = 1
                   Dim writeUserInfo As Boolean = True
                   If Not statuscode = WS_SERVER_SUCCESS Then
                       ' The loop makes at most four attempts that fail for reasons other than a
                       ' duplicate. A duplicate result decrements count while counter is below 50,
                       ' so it does not use up an attempt.
                       While ((Not (statuscode = WS_SERVER_SUCCESS)) And (count < 4))
                           count = count + 1
                           MessageBox("Now registering with server as '" + username + "'")
                           Try

                               statuscode = service.createUserHashed(username, password, email)

                               If statuscode = WS_DUPLICATE_ENTRY Then
                                   'not good enough
                                   counter += 1
                                   username = email + counter.ToString()
                                   If counter < 50 Then
                                       count -= 1
                                   End If
                               ElseIf (Not (statuscode = WS_SERVER_SUCCESS)) Then
                                   MessageBox("Error 701, statuscode: " + statuscode.ToString())
                               End If
                           Catch caughtExcept As Exception
                               MessageBox("Error 702: " + caughtExcept.ToString())
                           End Try
                           If Not statuscode = WS_SERVER_SUCCESS Then
                               username = email + counter.ToString()
                           End If
                       End While
                   End If

                   ' Only a registration the server acknowledged is written.
                   writeUserInfo = (statuscode = WS_SERVER_SUCCESS)
                   If writeUserInfo Then
                       'created successfully
                       MessageBox("Successfully created account with username: " + username + ", and password: " + password)

                       usernameline = "username" + ":" + username
                       ' entering user data into file, as opposed to doing it in memory is a compramise to give
                       ' the user a chance to edit what plugin think their data is
                       Me.ChangeToAppData()
                       If IO.File.Exists("userinfo.txt") Then
                           ' file exists, delete it
                           IO.File.Delete("userinfo.txt")
                       End If

                       Dim myStreamWriter As IO.StreamWriter = IO.File.CreateText("userinfo.txt")
                       myStreamWriter.WriteLine(usernameline)
                       myStreamWriter.WriteLine(eMailLine)
                       myStreamWriter.WriteLine(passLine)
                       myStreamWriter.Close()

                       ' Substring(9) strips the 9-character 'username:' and 'password:' prefixes,
                       ' leaving the values that were just written.
                       username = usernameline.Substring(9)
                       password = passLine.Substring(9)


                       Dim username2, password2, email2 As String
                       username2 = username
                       password2 = password
                       email2 = email
                       ' GetDataFromFile overwrites username, password and eaddress from the file,
                       ' so copies are taken first to compare against.
                       GetDataFromFile()

                       ' A mismatch means the file would not give back these values on the next
                       ' load, so setup halts.
                       If (username2.Equals(username)) And (password2.Equals(password)) And (email2.Equals(eaddress)) Then
                           ' all is well
                       Else
                           MessageBox("Error verifying data written to userinfo.txt")
                           halt = True
                           Exit Sub
                       End If

                   Else
                       MessageBox("Sorry, but the Aldalix Outlook Plugin could not contact the Aldalix Server.  The plugin will not work until it is able to connnect.  To fix this problem, make sure you are connected to the internet, and that your firewall allows you to connect to external servers on port 8080.")
                       ' No file is written on failure, so the next UserInfo call finds no
                       ' credentials and tries registering again.
                       username = Nothing
                       password = Nothing
                   End If

               Else
                   MessageBox("Sorry, but Aldalix can not figure out your email address.  This is needed to set up the program.")
               End If
           Catch caughtExcept As Exception
               MessageBox(caughtExcept.ToString() + vbCrLf + caughtExcept.StackTrace)
           End Try

       End Sub


       ''' <summary>
       ''' Makes the app-data directory current, creating it if needed. The relative names gogo.ini,
       ''' userinfo.txt and gogodebug.txt all depend on this. If it fails, applicationDataBackup
       ''' becomes current instead.
       ''' </summary>
       Public Sub ChangeToAppData()
           Try


               'set the current directory to be the "%app data%\Spamgogo folder
               If Not (System.IO.Directory.Exists(Me.applicationData)) Then
                   ' have to create %app data%\Aldalix dir
                   System.IO.Directory.CreateDirectory(Me.applicationData)
               End If


               Environment.CurrentDirectory = Me.applicationData
           Catch caughtExeption As Exception
               Environment.CurrentDirectory = Me.applicationDataBackup
           End Try
       End Sub

       ''' <summary>
       ''' Records the Redemption user type and loads stored credentials. It then registers a new
       ''' account if any of username, password or email is missing.
       ''' </summary>
       Public Sub UserInfo()
           Dim myUser As Redemption.SafeCurrentUser

           Try
               myUser = New Redemption.SafeCurrentUser
               userType = myUser.Type
               myUser.Cleanup()
               GetDataFromFile()
               If (Not (username = Nothing)) And (Not (password = Nothing)) And (Not (eaddress = Nothing)) Then
                   debug("got data from file correctly")
               Else
                   MessageBox("Aldalix is now registering with the Aldalix Server")
                   CreateAccount()

               End If

           Catch caughtException As Exception
               MessageBox(caughtException.ToString() + vbCrLf + caughtException.StackTrace)
           End Try

           debug("finished function UserInfo()")

       End Sub


	Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection

		' On host shutdown the host calls OnBeginShutdown itself, so it is called here only for
		' other disconnect modes.
		If (RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown) Then
			OnBeginShutdown(custom)
		End If


	End Sub

	Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
		Try
               Try
                   debug("onConnection")

                   tmrTimer = New System.Windows.Forms.Timer
                   tmrTimer.Enabled = False
                   tmrTimer.Interval = 5000
                   mailTimer.Enabled = False
                   mailTimer.Interval = 6500

                   ' The same object is given to both fields. If this throws, the fallback below
                   ' sets only OutlookNoEvents and turns on useTimer.
                   MyOutlook = application
                   OutlookNoEvents = application

               Catch ex As Exception
                   debug("Error 80040200:" + vbCrLf + ex.ToString())
                   Try

                       OutlookNoEvents = application
                       useTimer = True


                   Catch ex3 As Exception
                       debug("ex3: " + ex3.ToString())

                       Try
                           ' The GUIDs are only logged, to help show why the application object
                           ' could not be assigned.
                           Dim appType As System.Type = application.GetType()

                           Dim guid2 As Guid = appType.GUID
                           debug("guid of application object: " + guid2.ToString())

                           debug("guid of addininst object: " + addInInst.GetType().GUID.ToString())

                       Catch ex4 As Exception
                           debug(ex4.ToString())
                       End Try

                   End Try
               End Try

               If MyOutlook Is Nothing Then
                   debug("MyOutlook is nothing")
               End If

               ' A host that connects the add-in after startup does not call OnStartupComplete, so
               ' it is called here. At startup the host calls it later by itself.
               If connectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
                   OnStartupComplete(custom)

               ElseIf connectMode = Extensibility.ext_ConnectMode.ext_cm_Startup Then

               Else
                   MessageBox("unreachable block")
               End If


           Catch caughtException As Exception

			MessageBox(caughtException.ToString() + vbCrLf + caughtException.StackTrace)
		End Try

	End Sub


	''' <summary>
	''' Walks every top-level store in the MAPI namespace, refreshing topLevelCount, and maps each
	''' store's junk folder to its inbox. An error in one store is shown and the loop moves on.
	''' </summary>
	Sub GetJunk()

		Try

			Dim oNamespace As Outlook.NameSpace
               Dim oTopLevelFolders As Outlook.Folders
               Dim oTopLevelFolder As Outlook.MAPIFolder

               oNamespace = OutlookNoEvents.GetNamespace("MAPI")
               oTopLevelFolders = oNamespace.Folders
               topLevelCount = oTopLevelFolders.Count

               For i As Integer = 1 To oTopLevelFolders.Count
                   Try

                       oTopLevelFolder = oTopLevelFolders(i)


                       GetJunkFromTopLevel(oTopLevelFolder)

                   Catch caughtException As Exception
                       MessageBox(caughtException.ToString())
                   End Try
               Next

           Catch caughtException As Exception
               MessageBox(caughtException.ToString() + vbCrLf + caughtException.StackTrace)
           End Try

	End Sub
	''' <summary>
	''' Does the same walk as GetJunk, but fills dihash with deleted-items folders through
	''' GetDeletedFromTopLevel.
	''' </summary>
	Sub GetDeleted()

		Try

			Dim oNamespace As Outlook.NameSpace
			Dim oTopLevelFolders As Outlook.Folders
			Dim oTopLevelFolder As Outlook.MAPIFolder

               oNamespace = OutlookNoEvents.GetNamespace("MAPI")
               oTopLevelFolders = oNamespace.Folders
               topLevelCount = oTopLevelFolders.Count

               For i As Integer = 1 To oTopLevelFolders.Count
                   Try


                       oTopLevelFolder = oTopLevelFolders(i)


                       GetDeletedFromTopLevel(oTopLevelFolder)
                   Catch caughtException As Exception
                       MessageBox(caughtException.ToString())
                   End Try
               Next

           Catch caughtException As Exception
               MessageBox(caughtException.ToString() + vbCrLf + caughtException.StackTrace)
           End Try

	End Sub


	'given a top level folder, this function will check to see if it has
	'a junk / trash folder, and if so, will map it as having an
	'inbox as the junk folder's mail source.
	Sub GetJunkFromTopLevel(ByRef topLevel As Outlook.MAPIFolder)

		Dim j As Integer = 0
		Dim inbox As Outlook.MAPIFolder = Nothing
		Dim junk As Outlook.MAPIFolder = Nothing
		If (topLevel IsNot Nothing) Then

			Dim otherJunk As Outlook.MAPIFolder = Nothing

			' Only direct children of the store are checked. An exact 'Junk E-Mail' name wins;
			' otherwise the last name containing 'unk' is used, case-sensitively, for example
			' 'Bulk Junk'.
			For j = 1 To topLevel.Folders.Count
				Dim folder As Outlook.MAPIFolder = topLevel.Folders.Item(j)
				If (folder.Name.Equals("Junk E-Mail")) Then
					junk = folder
				ElseIf (folder.Name.IndexOf("unk") <> -1) Then
					otherJunk = folder
				ElseIf (folder.Name.ToString().Equals("Inbox")) Then
					inbox = folder
				Else
					debug("not junk folder: " + folder.Name)
				End If
			Next

			If (junk Is Nothing) Then
				If (otherJunk IsNot Nothing) Then
					junk = otherJunk
				End If
			End If
		End If

		If (junk IsNot Nothing) Then
			If (inbox Is Nothing) Then
				debug("found a junk folder, but couldnt find an inbox to go with it for toplevel " + topLevel.Name.ToString())
			Else
				debug("found junk folder in toplevel: " + topLevel.Name.ToString())
				' jihash maps the junk folder's EntryID to the inbox of the same store.
				jihash.Add(junk.EntryID, inbox)
			End If
		Else
			debug("found no junk folder for toplevel " + topLevel.Name.ToString())
		End If


	End Sub


	Sub GetDeletedFromTopLevel(ByRef topLevel As Outlook.MAPIFolder)

		Dim j As Integer = 0
		Dim inbox As Outlook.MAPIFolder = Nothing
		Dim otherDeleted As Outlook.MAPIFolder = Nothing
		Dim deleted As Outlook.MAPIFolder = Nothing
		If (topLevel IsNot Nothing) Then


			' An exact 'Deleted Items' name wins. Otherwise the last name containing lowercase
			' 'trash' or 'deleted' is used, so 'Trash' with a capital T does not match.
			For j = 1 To topLevel.Folders.Count
				Dim folder As Outlook.MAPIFolder = topLevel.Folders.Item(j)
				If (folder.Name.Equals("Deleted Items")) Then
					deleted = folder
				ElseIf (folder.Name.IndexOf("trash") <> -1) Then
					otherDeleted = folder
				ElseIf (folder.Name.IndexOf("deleted") <> -1) Then
					otherDeleted = folder
				ElseIf (folder.Name.ToString().Equals("Inbox")) Then
					inbox = folder
				Else
					debug("not delted items folder: " + folder.Name)
				End If
			Next

			If (deleted Is Nothing) Then
				If (otherDeleted IsNot Nothing) Then
					deleted = otherDeleted
				End If
			End If
		End If

		If (deleted IsNot Nothing) Then
			If (inbox Is Nothing) Then
				debug("found a deleted items folder, but couldnt find an inbox to go with it for toplevel " + topLevel.Name.ToString())
			Else
				debug("found junk folder in toplevel: " + topLevel.Name.ToString())
				' dihash maps the deleted-items folder's EntryID to the inbox of the same store.
				dihash.Add(deleted.EntryID, inbox)
			End If
		Else
			debug("found no delted items folder for toplevel " + topLevel.Name.ToString())
		End If


	End Sub
End Class
