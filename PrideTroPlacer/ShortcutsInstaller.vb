Imports System.IO
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection
Imports wshom

<RunInstaller(True)> _
Public Class ShortcutsInstaller
	Inherits Installer

	' Holds the location of the executing exe file.
	Private _location As String = Nothing
	Private _name As String = Nothing
	Private _description As String = Nothing

	''' <summary>
	''' Location of the Quick Launch folder for the
	''' current user.
	''' </summary>
	Private ReadOnly Property QuickLaunchFolder() As String
		Get
			' This is under the current user's roaming AppData, even when ALLUSERS is set.
			Return Environment.GetFolderPath( _
					Environment.SpecialFolder.ApplicationData) _
				& "\Microsoft\Internet Explorer\Quick Launch"
		End Get
	End Property

	''' <summary>
	''' The target of our shortcuts
	''' </summary>
	Private ReadOnly Property ShortcutTarget() As String
		Get
			' Nothing means not looked up yet. The value is then kept for later calls.
			If _location Is Nothing Then
				_location = Assembly.GetExecutingAssembly().Location
			End If

			Return _location
		End Get
	End Property

	''' <summary>
	''' The friendly name of our shortcut. 
	''' </summary>
	''' <remarks>
	''' Uses the attributes in the assembly, but will default to the assembly file name
	''' if assembly title is not given.
	''' </remarks>
	Private ReadOnly Property ShortcutName() As String
		Get
			If _name Is Nothing Then
				Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()
				Dim attribute As Object
				Try
					' A missing title attribute makes the (0) index throw. The empty Catch then
					' leaves _name Nothing, so the assembly name is used.
					attribute = executingAssembly.GetCustomAttributes(GetType(AssemblyTitleAttribute), False)(0)
					_name = (DirectCast(attribute, AssemblyTitleAttribute)).Title
				Catch
				End Try
				If _name Is Nothing OrElse _name.Trim() = String.Empty Then
					_name = executingAssembly.GetName().Name
				End If
			End If

			Return _name
		End Get
	End Property

	''' <summary>
	''' The details of our shortcut.
	''' </summary>
	''' <remarks>
	''' Uses the attributes in the assembly but will default to 'Launch ShortcutName' if
	''' the description is not given.
	''' </remarks>
	Private ReadOnly Property ShortcutDescription() As String
		Get
			If _description Is Nothing Then
				Dim executingAssembly As Assembly = Assembly.GetExecutingAssembly()
				Dim attribute As Object
				Try
					attribute = executingAssembly.GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False)(0)
					_description = (DirectCast(attribute, AssemblyDescriptionAttribute)).Description
				Catch
				End Try
				If _description Is Nothing OrElse _description.Trim() = String.Empty Then
					' For a name of "Placer" this gives "Launch Placer".
					_description = "Launch " & Me.ShortcutName
				End If
			End If

			Return _description
		End Get
	End Property

	''' <summary>
	''' Overrides the Install methods
	''' </summary>
	''' <param name="savedState"></param>
	Public Overrides Sub Install(ByVal savedState As IDictionary)
		MyBase.Install(savedState)

		' A missing key fails the install before any shortcut or registry entry is made. The key
		' only has to exist, and its value may be empty.
		If (Not Context.Parameters.ContainsKey("ALLUSERS")) Then
			Throw New Exception( _
				String.Format("The {0} parameter has not been provided for the" _
					& " {1} class.", "ALLUSERS", Me.GetType()))
		End If

		If (Not Context.Parameters.ContainsKey("DESKTOP_SHORTCUT")) Then
			Throw New Exception( _
				String.Format("The {0} parameter has not been provided for the" _
					& " {1} class.", "DESKTOP_SHORTCUT", Me.GetType()))
		End If

		If (Not Context.Parameters.ContainsKey("QUICKLAUNCH_SHORTCUT")) Then
			Throw New Exception( _
				String.Format("The {0} parameter has not been provided for the" _
					& " {1} class.", "QUICKLAUNCH_SHORTCUT", Me.GetType()))
		End If

		If (Not Context.Parameters.ContainsKey("RIGHTCLICK_SHORTCUT")) Then
			Throw New Exception( _
				String.Format("The {0} parameter has not been provided for the" _
					& " {1} class.", "RIGHTCLICK_SHORTCUT", Me.GetType()))
		End If

		' Combine install context options with properties from executing assembly
		' to populate our target and description.
		Dim allUsers As Boolean = _
			Context.Parameters("ALLUSERS") <> String.Empty
		' Each option is on for any non-empty value, "0" included. Only an empty value turns it
		' off.
		Dim createDesktopShortcut As Boolean = _
			Context.Parameters("DESKTOP_SHORTCUT") <> String.Empty
		Dim createQuickLaunchShortcut As Boolean = _
			Context.Parameters("QUICKLAUNCH_SHORTCUT") <> String.Empty
		Dim createRightClickShortcut As Boolean = _
			Context.Parameters("RIGHTCLICK_SHORTCUT") <> String.Empty

		' Create the desired shortcuts.
		Dim shell As New WshShellClass()
		If createDesktopShortcut Then
			Dim desktopFolder As String = Nothing
			If allUsers Then
				' All Users Desktop:
				Try
					Dim specialFolder As Object = "AllUsersDesktop"
					desktopFolder = shell.SpecialFolders.Item(specialFolder).ToString()
				Catch
				End Try
			End If

			' If we wanted to install as all users and couldn't get the All Users
			' Desktop, or if we don't want to install as all users then get the
			' current User's Desktop.
			If desktopFolder Is Nothing Then
				desktopFolder = Environment.GetFolderPath( _
					Environment.SpecialFolder.DesktopDirectory)
			End If

			CreateShortcut(desktopFolder, ShortcutName, _
				ShortcutTarget, ShortcutDescription)
		End If

		' Quick Launch:
		If createQuickLaunchShortcut Then
			CreateShortcut(QuickLaunchFolder, ShortcutName, _
				ShortcutTarget, ShortcutDescription)
		End If

		If createRightClickShortcut Then
			' The first failed write, such as with no access to HKCR, skips the rest. The install
			' still goes on.
			Try
				' A name ending in a backslash names a key, so this writes the key's default
				' value, which Explorer shows as the menu text.
				shell.RegWrite("HKCR\*\Shell\Search using Placer\", _
					"Search using Placer", "REG_SZ")
				shell.RegWrite( _
					"HKCR\*\Shell\Search using Placer\command\", _
					"""" & ShortcutTarget & """ ""%1""", "REG_SZ")
				shell.RegWrite("HKCR\Folder\Shell\Search using Placer\", _
					"Search using Placer", "REG_SZ")
				shell.RegWrite( _
					"HKCR\Folder\Shell\Search using Placer\command\", _
					"""" & ShortcutTarget & """ ""%1""", "REG_SZ")
			Catch ex As Exception
			End Try
		End If
	End Sub 'Install

	''' <summary>
	''' Overrides the Uninstall method
	''' </summary>
	''' <param name="savedState"></param>
	Public Overrides Sub Uninstall(ByVal savedState As IDictionary)
		MyBase.Uninstall(savedState)

		DeleteShortcuts()
	End Sub 'Uninstall

	''' <summary>
	''' Overrides the Rollback method
	''' </summary>
	''' <param name="savedState"></param>
	Public Overrides Sub Rollback(ByVal savedState As IDictionary)
		MyBase.Rollback(savedState)

		DeleteShortcuts()
	End Sub 'Rollback

	''' <summary>
	''' Helper function that creates a shortcut in the given folder, appending
	''' .lnk to the given name for the shortcut file.
	''' </summary>
	''' <param name="folder">Folder in which to create the shortcut</param>
	''' <param name="name">Name of the shortcut</param>
	''' <param name="target">Shortcut target</param>
	''' <param name="description">Shortcut description</param>
	Private Sub CreateShortcut(ByVal folder As String, ByVal name As String, _
			ByVal target As String, ByVal description As String)
		' The file name is ShortcutName plus .lnk. DeleteShortcut builds the same name to find it
		' again.
		Dim shortcutFile As String = _
			Path.Combine(folder, (name & ".lnk"))

		Try	' We don't want errors to block installation.
			Dim shell As New WshShellClass()
			Dim shortcut As IWshShortcut = DirectCast(shell.CreateShortcut(shortcutFile), IWshShortcut)
			shortcut.TargetPath = target
			shortcut.Description = description
			' The icon is taken from an images folder beside the target, e.g. C:\App\Placer.exe
			' gives C:\App\images\pl.ico. A target with no backslash makes Substring throw, and no
			' shortcut is saved.
			shortcut.IconLocation = _
				target.Substring(0, target.LastIndexOf("\")) & "\images\pl.ico"
			shortcut.Save()
		Catch ex As Exception
		End Try
	End Sub 'CreateShortcut

	''' <summary>
	''' Helper function that removes the shortcuts we create on Install
	''' </summary>
	Private Sub DeleteShortcuts()
		Dim shell As New WshShellClass()

		' All User's Desktop:
		Try
			Dim specialFolder As Object = "AllUsersDesktop"

			' The ALLUSERS choice is not saved, so both desktops are cleared no matter which one
			' got the shortcut.
			DeleteShortcut(shell.SpecialFolders.Item(specialFolder).ToString(), _
				ShortcutName)
		Catch
		End Try

		' Current User's Desktop
		DeleteShortcut(Environment.GetFolderPath( _
				Environment.SpecialFolder.DesktopDirectory), ShortcutName)

		' Quick Launch
		DeleteShortcut(QuickLaunchFolder, ShortcutName)

		' Remove Right-Click-Shortcuts
		Try
			' Each command subkey is deleted before its parent, since RegDelete cannot remove a
			' key that still has subkeys. One failure skips the remaining deletes.
			shell.RegDelete("HKCR\*\Shell\Search using Placer\command\")
			shell.RegDelete("HKCR\*\Shell\Search using Placer\")
			shell.RegDelete("HKCR\Folder\Shell\Search using Placer\command\")
			shell.RegDelete("HKCR\Folder\Shell\Search using Placer\")
		Catch ex As Exception
		End Try
	End Sub 'DeleteShortcuts

	''' <summary>
	''' Helper function that removes a given shortcut file from a given folder.
	''' </summary>
	''' <param name="folder">Folder in which the shortcut is installed</param>
	''' <param name="name">Name of the shortcut</param>
	Private Sub DeleteShortcut(ByVal folder As String, ByVal name As String)
		Dim shortcutFile As String = Path.Combine(folder, (name & ".lnk"))
		Dim shortcut As New FileInfo(shortcutFile)

		' A shortcut that was never created is skipped, so clean-up can run for every folder.
		If shortcut.Exists Then
			Try	' We don't want errors to block uninstall.
				shortcut.Delete()
			Catch ex As Exception
			End Try
		End If
	End Sub 'DeleteShortcut
End Class 'ShortcutsInstaller
