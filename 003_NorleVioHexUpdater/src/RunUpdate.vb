' Runs an in-place upgrade of an installed COM+ extension from a Windows Forms window, writing
' each step to a list box. Execute reads the installed version from the registry into
' CurrentVersion, then calls the steps in a fixed order: remove the COM+ application, copy the new
' files over the install folder, re-register the DLL and its roles, run integration, apply the
' database scripts chosen by the old version, and last stamp the new version and install path into
' the registry. The install folder comes from Installdata and is used as a plain prefix for every
' target file. The shared functions at the end build the local Administrators group SID and turn
' it into an account name for the role membership.
Option Strict On
Option Explicit On 

Imports Microsoft.Win32

Class RunUpdate

    ''' <summary>
    ''' Every progress line goes here through Output. It must be non-null before Execute, or the
    ''' first Output throws and Execute reports failure.
    ''' </summary>
    Private WriteTo As ListBox
    ''' <summary>
    ''' Version found before the upgrade. Database compares it exactly, so it must be read before
    ''' Registry overwrites the stored value.
    ''' </summary>
    Private CurrentVersion As String

    Public Sub New(ByVal WriteTo As ListBox)
        Me.WriteTo = WriteTo
    End Sub

    ''' <summary>
    ''' Returns True only when every step ran without an exception. Any exception stops the
    ''' remaining steps, is shown in a dialog and yields False, and steps already done are not
    ''' undone.
    ''' </summary>
    Public Function Execute() As Boolean

        Try

            Dim regKey As RegistryKey
            Dim regKeyIn As RegistryKey

            'create helm extension sub key
            Dim software As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)

            ' CreateSubKey opens the key or makes it if absent, so a first run gets empty keys
            ' rather than an exception. GetValue then returns Nothing, CurrentVersion stays
            ' Nothing, and it matches none of the versions Database looks for.
            regKey = software.CreateSubKey("PW New Media")
            regKeyIn = regKey.CreateSubKey("Helm Extensions")

            CurrentVersion = CStr(regKeyIn.GetValue("Version"))
            regKeyIn.Close() : regKey.Close() : software.Close()

            Output("Updating from " & CurrentVersion)

            'unregister dlls
            UnregisterDLL()

            'copy all the files to the hex dir
            CopyHexFiles()

            'register hex
            RegisterDLL()

            'intergrate with helm
            Intergrate()

            'run update code for database
            Database()

            'set registry entries
            Registry()

            Output("Starting Disk Space Task")
            ' hexdisk.exe was placed in the install folder by CopyHexFiles. Process.Start does not
            ' wait, so True is returned while it still runs.
            System.Diagnostics.Process.Start( _
                Installdata.getdata("path") & "hexdisk.exe")

            Output("Update Complete. Tidying Up")

            Return True

        Catch ex As Exception

            Dim ex_display As New ExceptionDisplay(ex)
            ex_display.ShowDialog()

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Scripts run in ascending order, and each condition lists every earlier version, so an old
    ''' install climbs one step at a time. From 1.0.0 all three run, from 1.0.1 the last two, and
    ''' from 1.1.0 only the last. From any other value none run, including the 1.1.3 written by
    ''' Registry.
    ''' </summary>
    Private Sub Database()

        If CurrentVersion = "1.0.0" Then
            'update database
            Output("Update Database to v1.0.1")
            ExternalUpdateCode.ExternalUpdate.DBUpdate("updateTo1_0_1")
        End If

        If CurrentVersion = "1.0.0" Or CurrentVersion = "1.0.1" Then
            'update database
            Output("Update Database to v1.1.0")
            ExternalUpdateCode.ExternalUpdate.DBUpdate("updateTo1_1_0")
        End If

        If CurrentVersion = "1.0.0" Or CurrentVersion = "1.0.1" Or _
            CurrentVersion = "1.1.0" Then
            'update database
            Output("Update Database to v1.1.1")
            ExternalUpdateCode.ExternalUpdate.DBUpdate("updateTo1_1_1")
        End If

    End Sub

    ''' <summary>
    ''' Stamps the new version, so a later run of Execute finds 1.1.3 and skips every database
    ''' script. Also records the install folder under the products key.
    ''' </summary>
    Private Sub Registry()

        Output("Create Registry Entries")

        Dim regKey As RegistryKey
        Dim regKeyIn As RegistryKey
        Dim regKeyIn2 As RegistryKey
        Dim regKeyIn3 As RegistryKey


        'base key
        Dim software As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
        regKey = software.CreateSubKey("PW New Media")

        'create helm extension sub key
        regKeyIn = regKey.CreateSubKey("Helm Extensions")
        Output("    ... HKEY_LOCAL_MACHINE\SOFTWARE\PW New Media\Helm Extensions\Version")
        regKeyIn.SetValue("Version", "1.1.3")


        'hex key under helmtools
        regKeyIn2 = regKey.CreateSubKey("HelmTools")
        regKeyIn3 = regKeyIn2.CreateSubKey("Products")
        Output("    ... HKEY_LOCAL_MACHINE\SOFTWARE\PW New Media\HelmTools\Products\Hex")
        ' The stored value is the install-folder prefix exactly as Installdata returns it,
        ' trailing separator included.
        regKeyIn3.SetValue("Hex", Installdata.getdata("path"))
        regKeyIn3.Close() : regKeyIn2.Close() : regKeyIn.Close() : regKey.Close() : software.Close()

    End Sub

    ''' <summary>
    ''' Overwrites each shipped file in the install folder with the copy beside the running updater,
    ''' because the third argument of File.Copy is True. A missing source file throws and aborts
    ''' Execute. The install path is joined to file names with no separator, so it must end in a
    ''' backslash.
    ''' </summary>
    Private Sub CopyHexFiles()

        Output("Copying Files")

        ' The startup folder is normalized so that file names can be appended directly.
        Dim source As String = EnsureSlash(Application.StartupPath)

        'copy over hex files to folder
        'copy the dlls
        Output("    ... hex.dll")
        System.IO.File.Copy(source & "hex.dll", Installdata.getdata("path") & "hex.dll", True)
        Output("    ... interfaces.dll")
        System.IO.File.Copy(source & "interfaces.dll", Installdata.getdata("path") & "interfaces.dll", True)
        Output("    ... pht_hex.dll")
        System.IO.File.Copy(source & "pht_hex.dll", Installdata.getdata("path") & "pht_hex.dll", True)

        'copy setup.exe
        Output("    ... setup.exe")
        System.IO.File.Copy(source & "setup.exe", Installdata.getdata("path") & "setup.exe", True)

        'copy hexdisk.exe
        Output("    ... hexdisk.exe")
        System.IO.File.Copy(source & "hexdisk.exe", Installdata.getdata("path") & "hexdisk.exe", True)

        'copy hextask.exe
        Output("    ... hextask.exe")
        System.IO.File.Copy(source & "hextask.exe", Installdata.getdata("path") & "hextask.exe", True)

        'copy newssend.exe
        Output("    ... NewsSend.exe")
        System.IO.File.Copy(source & "NewsSend.exe", Installdata.getdata("path") & "NewsSend.exe", True)

        'copy intergration.exe
        Output("    ... intergration.exe")
        System.IO.File.Copy(source & "intergration.exe", Installdata.getdata("path") & "intergration.exe", True)
        ' The same executable is placed under a second name.
        System.IO.File.Copy(source & "intergration.exe", Installdata.getdata("path") & "reintergrate.exe", True)

        'copy updateTo1_0_1.sql
        Output("    ... updateTo1_0_1.sql")
        System.IO.File.Copy(source & "updateTo1_0_1.sql", Installdata.getdata("path") & "updateTo1_0_1.sql", True)

        'copy updateTo1_1_0.sql
        Output("    ... updateTo1_1_0.sql")
        System.IO.File.Copy(source & "updateTo1_1_0.sql", Installdata.getdata("path") & "updateTo1_1_0.sql", True)

        'copy updateTo1_1_1.sql
        Output("    ... updateTo1_1_1.sql")
        System.IO.File.Copy(source & "updateTo1_1_1.sql", Installdata.getdata("path") & "updateTo1_1_1.sql", True)

        'copy hex.sql
        Output("    ... hex.sql")
        System.IO.File.Copy(source & "hex.sql", Installdata.getdata("path") & "hex.sql", True)

        'copy Hex Release History.txt
        Output("    ... Hex Release History.txt")
        System.IO.File.Copy(source & "Hex Release History.txt", Installdata.getdata("path") & "Hex Release History.txt", True)


        'copy resources to new dir
        Output("    ... Resources")
        ' The old resources are copied into a timestamped folder before the new ones overwrite
        ' them.
        System.IO.Directory.CreateDirectory(Installdata.getdata("path") & "backups")
        ' Parts are joined without separators and without leading zeros, so at 9:07:03 the time
        ' part is "-973". A second run within the same second reuses the folder and its files are
        ' overwritten.
        Dim bkup() As String = {Installdata.getdata("path"), "backups\resources_", _
            CStr(Now.Day), CStr(Now.Month), CStr(Now.Year), "-", CStr(Now.Hour), _
            CStr(Now.Minute), CStr(Now.Second)}
        Dim bkupString As String = String.Concat(bkup)
        ' If the old resources folder is missing, GetFiles throws and the catch swallows it, which
        ' leaves the empty backup folder behind.
        Try
            System.IO.Directory.CreateDirectory(bkupString)
            CopyDir(New System.IO.DirectoryInfo(Installdata.getdata("path") & "resources\"), New System.IO.DirectoryInfo(bkupString))
        Catch
            'dont do anything with this. the file probably doesnt exist
        End Try
        ' CopyDir creates only subfolders, so the top-level destination folder is created
        ' first, for a first install. Existing files are overwritten.
        System.IO.Directory.CreateDirectory(Installdata.getdata("path") & "resources")
        ' CopyDir inserts its own backslash, so the source needs none after "resources".
        CopyDir(New System.IO.DirectoryInfo(source & "resources"), New System.IO.DirectoryInfo(Installdata.getdata("path") & "resources\"))

    End Sub


    '========================================================================
    ' Recursivley copy a directory from one file system location to another.
    '========================================================================
    Private Sub CopyDir(ByVal FolderFrom As System.IO.DirectoryInfo, ByVal FolderTo As System.IO.DirectoryInfo)

        Dim i As Integer

        ' Copy the files.
        ' Obtains a list of fully qualified file names in the specified folder

        Dim astrFiles() As String = System.IO.Directory.GetFiles( _
            FolderFrom.FullName) ' Folder to be copied

        ' For an empty folder GetFiles returns an empty array, whose bounds 0 to -1 skip the loop.
        ' Each copy overwrites, and the destination folder must already exist.
        For i = astrFiles.GetLowerBound(0) To astrFiles.GetUpperBound(0)
            ' Just want the filename.ext part, so get the file info for
            ' the file, and Then access its Name property.
            System.IO.File.Copy(astrFiles(i), _
                FolderTo.FullName & "\" & _
                New System.IO.FileInfo(astrFiles(i)).Name, True)
        Next


        ' Copy the folders.
        ' Obtains a list of fully qualified folder names in the specified folder

        Dim astrFolders() As String = System.IO.Directory.GetDirectories( _
            FolderFrom.FullName) ' Folder to be copied

        ' Each subfolder is created before the recursive call, because the nested File.Copy needs
        ' its target folder. Recursion ends at folders with no subfolders.
        For i = astrFolders.GetLowerBound(0) To astrFolders.GetUpperBound(0)
            ' Get the rightmost folder name
            Dim strFolderName As String = _
            New System.IO.DirectoryInfo(astrFolders(i)).Name

            ' Prepare a DirectoryInfo object for the new copy folder
            Dim di As New System.IO.DirectoryInfo(FolderTo.FullName & "\" & strFolderName)

            ' Create the destination folder
            di.Create()

            ' Copy this subfolder and its contents to the new location
            CopyDir( _
                New System.IO.DirectoryInfo( _
                    FolderFrom.FullName & "\" & strFolderName), _
                    di)

        Next

    End Sub

    ''' <summary>
    ''' Trims spaces, turns forward slashes into backslashes and appends one backslash if none ends
    ''' the text. " C:/App " becomes "C:\App\", and an empty string becomes "\". Text already ending
    ''' in several backslashes keeps them all.
    ''' </summary>
    Private Function EnsureSlash(ByVal Text As String) As String
        'returns a string ending with 1 backslash

        Text = Trim(Text)
        Text = Text.Replace("/", "\")
        If Not Right(Text, 1) = "\" Then Text = Text & "\"
        Return Text

    End Function

    ''' <summary>
    ''' Also serves as the handler for the integrator's OutputText event, so it must keep a single
    ''' String parameter.
    ''' </summary>
    Private Sub Output(ByVal Text As String)

        'add Text to the output listbox and select it

        WriteTo.Items.Add(Text)
        ' Selecting the last item scrolls it into view.
        WriteTo.SelectedIndex = WriteTo.Items.Count - 1
        ' Every step runs on the UI thread. DoEvents lets the list box repaint between steps, and
        ' it also lets other queued window messages run mid-update.
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Each call sits in its own Try, so removal is still attempted when stopping fails. An
    ''' application that is absent, as on a first install, does not abort Execute.
    ''' </summary>
    Private Sub UnregisterDLL()

        'delete the com+ applications from the store and from the system

        Output("Unregistering Hex COM+ Application")

        Try
            Output("  ... Stop COM+ Application")
            COMPlus.StopComPlusApplication( _
                "Helm Extensions", "")
        Catch
            'dont actually need to do anything
            'this will fire up a error if it has not
            'been unregged before
        End Try

        Try
            Output("  ... Remove COM+ Application")
            COMPlus.DelComPlusApplication( _
                "Helm Extensions", "")

        Catch
            'dont actually need to do anything
            'this will fire up a error if it has not
            'been unregged before
        End Try


    End Sub

    ''' <summary>
    ''' Order matters here. The application and its roles exist before members are added. hex.dll,
    ''' already copied, is then loaded and installed into that application, and only afterwards are
    ''' roles attached to the components it created. Nothing here is caught, so any failure aborts
    ''' Execute.
    ''' </summary>
    Private Sub RegisterDLL()

        'insert the com+ applications into the store
        'and register them on the system

        Output("Registering Hex COM+ Application")

        Output("  ... Adding COM+ Application")
        'add applications
        COMPlus.AddComPlusApplication("Helm Extensions", _
                "COM+ Application for Helm Extensions, developed by PW New Media. www.vendor.example", _
                "")

        'create roles
        Output("  ... Adding Roles")
        Output("      ... Control Panel")
        COMPlus.AddComPlusAppRole("Helm Extensions", _
            "Control Panel", "")

        Output("      ... System")
        COMPlus.AddComPlusAppRole("Helm Extensions", _
            "System", "")

        'add users to roles
        Output("  ... Adding Users to Roles")
        Output("      ... HELM_WEB to Control Panel")
        COMPlus.AddComPlusAppRoleMember("Helm Extensions", _
            "Control Panel", "HELM_WEB", "")

        Output("      ... Administrators to System")
        ' The group is found through its well-known SID rather than written as a literal, because
        ' its name differs between Windows language editions.
        COMPlus.AddComPlusAppRoleMember("Helm Extensions", _
            "System", GetAdminGroupName, "")

        'register dll
        Output("  ... Registering all Components")
        Dim objAssembly As System.Reflection.Assembly
        ' LoadFile reads from the install folder, so CopyHexFiles must have run first.
        objAssembly = System.Reflection.Assembly _
            .LoadFile(Installdata.getdata("path") & "hex.dll")

        Dim helper As New System.EnterpriseServices.RegistrationHelper()

        Dim objreg As System.Runtime.InteropServices.RegistrationServices
        objreg = New System.Runtime.InteropServices.RegistrationServices

        ' RegisterAssembly writes the COM class entries with the file location as code base.
        ' InstallAssembly then puts the serviced components into the named COM+ application and
        ' writes hex.tlb beside the DLL. FindOrCreateTargetApplication makes it reuse the
        ' application added above.
        objreg.RegisterAssembly(objAssembly, System.Runtime.InteropServices.AssemblyRegistrationFlags.SetCodeBase)
        helper.InstallAssembly(Installdata.getdata("path") & "hex.dll", "Helm Extensions", Installdata.getdata("path") & "hex.tlb", System.EnterpriseServices.InstallationFlags.FindOrCreateTargetApplication)

        'add roles to components 
        Output("  ... Adding Roles to Components")

        'main
        Output("      ... Control Panel & System for Hex.Main")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Main", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Main", _
            "System")

        'Diskspace
        Output("      ... Control Panel & System for Hex.DiskSpace")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.DiskSpace", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.DiskSpace", _
            "System")

        'ParentPaths
        Output("      ... Control Panel & System for Hex.ParentPaths")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.ParentPaths", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.ParentPaths", _
            "System")

        'PHPChanger
        Output("      ... Control Panel & System for Hex.PHPChanger")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.PHPChanger", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.PHPChanger", _
            "System")

        'Miscellaneous
        Output("      ... Control Panel & System for Hex.Misc")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Misc", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Misc", _
            "System")

        'Newsletter
        Output("      ... Control Panel & System for Hex.Newsletter")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Newsletter", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Newsletter", _
            "System")

        'Reports
        Output("      ... Control Panel & System for Hex.Reports")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Reports", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Reports", _
            "System")

        'Log Files
        Output("      ... Control Panel & System for Hex.LogFiles")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.LogFiles", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.LogFiles", _
            "System")

        'Forwards
        Output("      ... Control Panel & System for Hex.Forwards")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Forwards", _
            "Control Panel")
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.Forwards", _
            "System")

        'SystemFunctions
        Output("      ... System for Hex.SystemFunctions")
        ' This component gets only the System role, while every other component above gets both
        ' roles.
        COMPlus.AddRoleToComponent( _
            "Helm Extensions", _
            "NorleVio.Hex.SystemFunctions", _
            "System")

    End Sub

    ''' <summary>
    ''' The integrator reports through Output by way of its OutputText event. It installs into the
    ''' Control Panel folder under the second configured base folder, which must end in a backslash.
    ''' </summary>
    Private Sub Intergrate()

        Dim i As Intergrators = Installdata.Intergrators
        AddHandler i.OutputText, AddressOf Output
        i.Install(Installdata.getdata("HelmPath") & "Control Panel\", Installdata.Locs)

    End Sub

#Region " Declare PInvokes "

    ''' <summary>
    ''' Fills lpPSid with a pointer to a new SID built from the authority and the first
    ''' nSubAuthorityCount sub-authorities. The SID must later be released with FreeSid.
    ''' </summary>
    Public Declare Function AllocateAndInitializeSid Lib "advapi32.dll" _
       (ByRef pIdentifierAuthority As SID_IDENTIFIER_AUTHORITY, _
        ByVal nSubAuthorityCount As Byte, _
        ByVal nSubAuthority0 As Integer, _
        ByVal nSubAuthority1 As Integer, _
        ByVal nSubAuthority2 As Integer, _
        ByVal nSubAuthority3 As Integer, _
        ByVal nSubAuthority4 As Integer, _
        ByVal nSubAuthority5 As Integer, _
        ByVal nSubAuthority6 As Integer, _
        ByVal nSubAuthority7 As Integer, _
        ByRef lpPSid As Integer) As Integer

    Public Declare Sub FreeSid Lib "advapi32.dll" _
       (ByVal pSid As Integer)

    ''' <summary>
    ''' ANSI form of the call. Name and ReferencedDomainName are preset buffers. The two length
    ''' arguments go in as buffer sizes and come back as the lengths written.
    ''' </summary>
    Public Declare Function LookupAccountSid Lib "advapi32.dll" _
       Alias "LookupAccountSidA" _
      (ByVal lpSystemName As String, _
       ByVal Sid As Integer, _
       ByVal Name As String, _
       ByRef cbName As Integer, _
       ByVal ReferencedDomainName As String, _
       ByRef cbReferencedDomainName As Integer, _
       ByRef peUse As Short) As Integer

    Private Declare Function InitializeSid Lib "advapi32.dll" _
       (ByVal Sid As Integer, _
        ByVal pIndentifierAuthority As Integer, _
        ByVal nSubAuthorityCount As Byte) As Integer

    Private Declare Function GetSidSubAuthority Lib "advapi32.dll" _
       (ByVal Sid As Integer, _
        ByVal nSubAuthority As Integer) As Integer

    Private Declare Function GetSidSubAuthorityCount Lib "advapi32.dll" _
       (ByVal Sid As Integer) As Integer

    Private Declare Function GetSidIdentifierAuthority Lib "advapi32.dll" _
       (ByVal Sid As Integer) As Integer

    Private Declare Function GetSidLengthRequired Lib "advapi32.dll" _
       (ByVal nSubAuthorityCount As Byte) As Integer

    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" _
       (ByRef hpvDest As Object, _
        ByVal hpvSource As Integer, _
        ByVal cbCopy As Integer)

    Private Declare Sub CopyDWORDFromPtr Lib "kernel32" Alias "RtlMoveMemory" _
       (ByVal hpvDest As Integer, _
        ByVal hpvSource As Integer, _
        ByVal cbCopy As Integer)

    Private Declare Sub CopyDWORD Lib "kernel32" Alias "RtlMoveMemory" _
       (ByVal hpvDest As Integer, _
        ByRef hpvSource As Integer, _
        ByVal cbCopy As Integer)

    Private Declare Function GetProcessHeap Lib "kernel32" _
       () As Integer

    Private Declare Function HeapAlloc Lib "kernel32" _
       (ByVal hHeap As Integer, _
        ByVal dwFlags As Integer, _
        ByVal dwBytes As Integer) As Integer

    Private Declare Function HeapFree Lib "kernel32" _
       (ByVal hHeap As Integer, _
        ByVal dwFlags As Integer, _
        ByVal lpMem As Integer) As Integer

    Private Declare Function NetApiBufferFree Lib "netapi32" _
       (ByVal Buffer As Integer) As Integer

    Private Declare Function NetUserModalsGet Lib "netapi32" _
       (ByVal serverName As Integer, _
        ByVal level As Integer, _
        ByRef BufPtr As Integer) As Integer

    Public Const NERR_Success As Short = 0

    Public Const SECURITY_WORLD_SID_AUTHORITY As Short = 1
    Public Const SECURITY_NT_AUTHORITY As Short = 5
    Public Const SECURITY_BUILTIN_DOMAIN_RID As Integer = 32

    ' Well-Known alias RIDs
    Public Const DOMAIN_ALIAS_RID_ADMINS As Integer = &H220

    Public Const DOMAIN_ALIAS_RID_USERS As Integer = &H221

    ' Well-Known security identifier (SID) RIDs
    Public Const SECURITY_LOCAL_SYSTEM_RID As Short = 18

    Public Const SECURITY_WORLD_RID As Short = 0

    ' Well-Known user RIDs
    Public Const DOMAIN_USER_RID_ADMIN As Short = 500

    Public Const DOMAIN_USER_RID_GUEST As Short = 501

    ' Well-Known groups RIDs
    Public Const DOMAIN_GROUP_RID_ADMINS As Short = 512

    ''' <summary>
    ''' A six-byte authority with the most significant byte first, so an authority value of 5 sits
    ''' in the last byte.
    ''' </summary>
    Public Structure SID_IDENTIFIER_AUTHORITY

        <VBFixedArray(6), _
            Runtime.InteropServices.MarshalAs( _
            Runtime.InteropServices.UnmanagedType.ByValArray, _
            sizeconst:=6)> _
            Public Value() As Byte

        ''' <summary>
        ''' The array is Nothing in a fresh structure. ReDim Value(6) makes indexes 0 to 6, and the
        ''' marshaller sends only the first six.
        ''' </summary>
        Public Sub Initialize()
            ReDim Value(6)
        End Sub
    End Structure

    Public Structure USER_MODALS_INFO_2

        Public usrmod2_domain_name As Integer

        Public usrmod2_domain_id As Integer

    End Structure

#End Region

#Region " Name of administrators "

    ''' <summary>
    ''' Resolves a SID pointer to its account name on the local machine. The domain part is filled
    ''' in but discarded, and the result of LookupAccountSid is not checked.
    ''' </summary>
    Public Shared Function NameOfSid(ByVal lSid As Integer) As String

        Dim Name As String
        Dim domName As String

        Dim dom_len As Integer
        Dim name_len As Integer

        Dim peUse As Short

        ' Each buffer is 255 characters, with a matching size given in name_len and dom_len.
        Name = Space(255)
        domName = Space(255)
        name_len = 255
        dom_len = 255

        LookupAccountSid(Nothing, lSid, Name, name_len, _
           domName, dom_len, peUse)

        ' name_len comes back as the length of the name, without the terminator and padding.
        Return Left(Name, name_len)

    End Function

    ''' <summary>
    ''' Builds the builtin Administrators SID, names it, then frees it, so the caller receives only
    ''' a string.
    ''' </summary>
    Public Shared Function GetAdminGroupName() As String

        Dim lSid As Integer
        Dim NTAuthority As SID_IDENTIFIER_AUTHORITY
        Dim Name As String

        NTAuthority.Initialize()
        ' Authority bytes 0,0,0,0,0,5 form the NT authority.
        NTAuthority.Value(5) = SECURITY_NT_AUTHORITY

        ' Two sub-authorities, 32 and &H220 (544), give S-1-5-32-544. The other six values are
        ' ignored because the count is 2.
        AllocateAndInitializeSid(NTAuthority, 2, _
           SECURITY_BUILTIN_DOMAIN_RID, _
           DOMAIN_ALIAS_RID_ADMINS, _
           0, 0, 0, 0, 0, 0, lSid)

        ' Translate it to its account name.

        Name = NameOfSid(lSid)

        ' Freed only after NameOfSid has returned its managed string, which no longer needs the
        ' SID.
        FreeSid(lSid)

        Return Name

    End Function

#End Region

End Class
