Imports System.Configuration.Install
Imports Microsoft.Win32
Imports PrideTro.Placer

''' <summary>
''' ShortcutsInstaller as Windows Installer calls it. Under Mono the exe's location has no
''' backslash, so no shortcut file is saved; the right-click entries are.
''' </summary>
Public Class InstallerTests

    ''' <summary>
    ''' Builds an installer with a fresh InstallContext and sets each named parameter to "1". Any
    ''' parameter not named is simply absent.
    ''' </summary>
    Private Function NewInstaller(ByVal ParamArray Parameters As String()) As ShortcutsInstaller
        Dim inst As New ShortcutsInstaller
        inst.Context = New InstallContext
        For Each strName As String In Parameters
            inst.Context.Parameters(strName) = "1"
        Next
        Return inst
    End Function

    <Fact>
    Public Sub InstallWritesTheRightClickEntriesAndUninstallRemovesThem()
        ' All four parameters are given, so Install has everything it reads.
        Dim inst As ShortcutsInstaller = NewInstaller("ALLUSERS", "DESKTOP_SHORTCUT", "QUICKLAUNCH_SHORTCUT", "RIGHTCLICK_SHORTCUT")

        inst.Install(New Hashtable)

        For Each strKey As String In {"*\Shell\Search using Placer", "Folder\Shell\Search using Placer"}
            Using k As RegistryKey = Registry.ClassesRoot.OpenSubKey(strKey)
                Assert.Equal("Search using Placer", k.GetValue(""))
            End Using
            Using k As RegistryKey = Registry.ClassesRoot.OpenSubKey(strKey & "\command")
                ' Both the executable's location and "%1" are quoted, so a right-clicked path with
                ' spaces arrives as one argument.
                Assert.Equal("""" & GetType(ShortcutsInstaller).Assembly.Location & """ ""%1""", k.GetValue(""))
            End Using
        Next

        ' After Uninstall, both keys written by Install must be gone.
        inst.Uninstall(New Hashtable)

        Assert.Null(Registry.ClassesRoot.OpenSubKey("*\Shell\Search using Placer"))
        Assert.Null(Registry.ClassesRoot.OpenSubKey("Folder\Shell\Search using Placer"))
    End Sub

    <Fact>
    Public Sub AMissingParameterFailsWithItsMessage()
        ' QUICKLAUNCH_SHORTCUT is left out, so Install must fail with a message that names it.
        Dim inst As ShortcutsInstaller = NewInstaller("ALLUSERS", "DESKTOP_SHORTCUT", "RIGHTCLICK_SHORTCUT")

        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() inst.Install(New Hashtable))

        Assert.StartsWith("The QUICKLAUNCH_SHORTCUT parameter has not been provided", ex.Message)
    End Sub
End Class
