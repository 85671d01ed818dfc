Imports System.Windows.Media
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

Namespace Common5
''' <summary>
''' Application, file and folder helpers shared by every part.
''' </summary>
Public Module ___BRGeneral

    ''' <summary>Result of CheckDirectoryIsValid.</summary>
    Public Enum CheckDirectoryResultsEnum As Integer
        Valid = 0
        InvalidPath = 1
        ValidButMissing = 2
    End Enum

    ''' <summary>The background of the dark blue dialogs (database selection).</summary>
    Public ReadOnly Property DARK_BLUE_BACKGROUND_COLOR As Color
        Get
            Return Color.FromRgb(&H10, &H24, &H4A)
        End Get
    End Property

    Private ReadOnly Property MainAssembly As Assembly
        Get
            Return If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
        End Get
    End Property

    ''' <summary>The title of the running program, for message boxes.</summary>
    Public Function GetApplicationTitle() As String
        Dim title = MainAssembly.GetCustomAttribute(Of AssemblyTitleAttribute)()?.Title
        Return If(String.IsNullOrWhiteSpace(title), GetApplicationProductName(), title)
    End Function

    ''' <summary>The product name of the running program, or its assembly name when it has none.</summary>
    Public Function GetApplicationProductName() As String
        Dim product = MainAssembly.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product
        Return If(String.IsNullOrWhiteSpace(product), MainAssembly.GetName().Name, product)
    End Function

    ''' <summary>The version of the running program, e.g. "5.1.20".</summary>
    Public Function GetApplicationVersionString() As String
        Return MainAssembly.GetName().Version.ToString(3)
    End Function

    ''' <summary>
    ''' The folder for this computer's local files of the given settings profile: the GaldeLio
    ''' folder under the local application data, or its Profiles\[name] subfolder for a named profile.
    ''' </summary>
    Public Function GetLocalFilesDirectory(profileName As String) As String
        Dim baseFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio")
        Return If(String.IsNullOrWhiteSpace(profileName), baseFolder, Path.Combine(baseFolder, Profiles.PROFILES_FOLDER, profileName))
    End Function

    Public Function CheckFileExists(filename As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(filename) AndAlso File.Exists(filename)
    End Function

    ''' <summary>The length of the file in bytes, or 0 when it does not exist.</summary>
    Public Function GetFileLength(filename As String) As Long
        Return If(CheckFileExists(filename), New FileInfo(filename).Length, 0L)
    End Function

    ''' <summary>A new unique file name in the temporary folder with the given extension ("wav" or ".wav").</summary>
    Public Function GetTempFilename(extension As String) As String
        Return GetTempFilename(Path.GetTempPath(), extension)
    End Function

    ''' <summary>A new unique file name in folder with the given extension.</summary>
    Public Function GetTempFilename(folder As String, extension As String) As String
        Dim ext = If(extension, "").TrimStart("."c)
        Return Path.Combine(folder, Guid.NewGuid().ToString("N") & If(ext = "", "", "." & ext))
    End Function

    ''' <summary>
    ''' Checks that path is a usable folder name; with checkExists it must also exist.
    ''' </summary>
    Public Function CheckDirectoryIsValid(path As String, Optional checkExists As Boolean = True) As CheckDirectoryResultsEnum
        Try
            If String.IsNullOrWhiteSpace(path) OrElse path.IndexOfAny(IO.Path.GetInvalidPathChars()) >= 0 Then Return CheckDirectoryResultsEnum.InvalidPath
            IO.Path.GetFullPath(path)
        Catch ex As Exception
            Return CheckDirectoryResultsEnum.InvalidPath
        End Try
        If checkExists AndAlso Not Directory.Exists(path) Then Return CheckDirectoryResultsEnum.ValidButMissing
        Return CheckDirectoryResultsEnum.Valid
    End Function

    ''' <summary>
    ''' Checks that the Visual C++ 2015 (or later) runtime that the native component needs is
    ''' installed, and tells the user when it is not. Returns True when it is installed.
    ''' </summary>
    Public Function CheckAndPromptForVS2015Runtimes(componentName As String) As Boolean
        Dim keyName = "SOFTWARE\Microsoft\VisualStudio\14.0\VC\Runtimes\" & If(Environment.Is64BitProcess, "x64", "x86")
        Dim installed As Boolean
        Try
            Using key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey(keyName)
                installed = key IsNot Nothing AndAlso CInt(key.GetValue("Installed", 0)) = 1
            End Using
        Catch ex As Exception
            ___BRDebug.AppendException(ex)
        End Try
        If Not installed Then
            ___BRDebug.ReportError($"checking for the Microsoft Visual C++ 2015 runtime that '{componentName}' needs; please install it", Nothing, False)
        End If
        Return installed
    End Function

End Module
End Namespace
