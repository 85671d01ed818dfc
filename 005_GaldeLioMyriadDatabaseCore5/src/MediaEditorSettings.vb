' Holds the external audio editor settings as a change-notifying, data-contract-serializable
' object that also converts itself to and from an XML element. Bindable commands fill in the
' editor path or the temporary folder by automatic search, a file dialog or a folder browser. Each
' of them writes back through the property setters, so bound views are notified. SetXml reads
' every setting using the current value as the fallback. GetXML writes the matching mediaEditor
' element and leaves out blank paths, so reading its own output back keeps those paths as they
' were.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports System.IO
Imports System.Xml.Linq

Imports Prism.Commands

Imports GaldeLio.Common5

<DataContract()>
Public Class MediaEditorSettings
    Implements INotifyPropertyChanged
#Region "INotifyPropertyChanged implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

    ''' <summary>
    ''' EmitDefaultValue False means a False value is left out of the serialized data. This is an
    ''' auto-property, so changing it raises no PropertyChanged.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property IsEnabled As Boolean

    ''' <summary>
    ''' Auto-property without notification. The initializer gives Normal to instances created with
    ''' New, and the DefaultValue attribute records the same value as an integer.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <DefaultValue(CInt(ProcessPriorityEnum.Normal))>
    Public Property PriorityClass As ProcessPriorityEnum = ProcessPriorityEnum.Normal

    Private _EditorFilename As String = ""
    <DataMember(EmitDefaultValue:=False)>
    Public Property EditorFilename As String
        Get
            Return _EditorFilename
        End Get
        Set(value As String)
            ' A Nothing field always counts as changed. Otherwise the case-sensitive Equals
            ' decides, so assigning Nothing over a non-empty name also assigns and notifies.
            If _EditorFilename Is Nothing OrElse Not _EditorFilename.Equals(value) Then
                _EditorFilename = value
                NotifyPropertyChanged("EditorFilename")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Auto-property, so toggling it raises no PropertyChanged, unlike the path properties around
    ''' it.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property UseTemporaryFilesPath As Boolean
    Private _TemporaryFilesPath As String = ""
    <DataMember(EmitDefaultValue:=False)>
    Public Property TemporaryFilesPath As String
        Get
            Return _TemporaryFilesPath
        End Get
        Set(value As String)
            ' Uses the same change guard as EditorFilename, so notifications fire only on a real
            ' difference.
            If _TemporaryFilesPath Is Nothing OrElse Not _TemporaryFilesPath.Equals(value) Then
                _TemporaryFilesPath = value
                NotifyPropertyChanged("TemporaryFilesPath")
            End If
        End Set
    End Property

#Region "DelegateCommands"
    ''' <summary>
    ''' The command is built during field initialisation and has no CanExecute delegate, so it is
    ''' always enabled.
    ''' </summary>
    Private _SearchMediaEditorCommand As New DelegateCommand(AddressOf SearchMediaEditor)
    Public ReadOnly Property SearchMediaEditorCommand() As DelegateCommand
        Get
            Return _SearchMediaEditorCommand
        End Get
    End Property

''' <summary>
''' Overwrites EditorFilename only when the search succeeds. On failure the existing value is kept
''' and the user is told.
''' </summary>
Private Sub SearchMediaEditor()
    Dim location As String = FindAudioEditor()
    If location > "" Then
        EditorFilename = location
    Else
        MessageBox.Show("A suitable Audio Editor could not be found automatically.", "Search for Audio Editor", MessageBoxButton.OK, MessageBoxImage.Exclamation)
    End If
End Sub

''' <summary>
''' Probes five candidate locations in a fixed order, and the first file that exists wins. Every
''' later probe is skipped once location is set, and the result is "" when nothing is found.
''' </summary>
Public Shared Function FindAudioEditor() As String

    Dim tempString As String = ""
    Dim location As String = ""

    ___BRDebug.Append("Start FindAudioEditor", DebugMode.Normal, DebugIndent.Indent)

    ' Always true here. The first probe is a fixed path under the 32-bit Program Files folder.
    If location = "" Then
        tempString = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Hindenburg Systems", "Hindenburg", "Hindenburg.exe")
        If File.Exists(tempString) Then
            location = tempString
        End If
    End If

    ' look for Adobe Audition 3
    If location = "" Then
        ' This registry value holds a full executable path. A missing value yields "", which fails
        ' File.Exists, so location stays empty.
        tempString = Trim(BRRegistry.ReadString( _
                    BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, _
                    "Software\Adobe\Audition\3.0", _
                    "ApplicationPath", _
                    ""))
        If File.Exists(tempString) Then
            location = tempString
        End If
    End If

    If location = "" Then
        ' These keys hold a folder rather than a file, so a fixed executable name is appended with
        ' a backslash, but only when the folder is non-blank.
        tempString = Trim(BRRegistry.ReadString( _
                    BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, _
                    "Software\Syntrillium\CEPro", _
                    "MAINDIR", _
                    ""))
        If Trim(tempString) > "" Then
            tempString += "\COOLPRO.EXE"
            If File.Exists(tempString) Then
                location = tempString
            End If
        End If
    End If
    If location = "" Then
        tempString = Trim(BRRegistry.ReadString( _
                    BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, _
                    "Software\Syntrillium\CE2000", _
                    "MAINDIR", _
                    ""))
        If Trim(tempString) > "" Then
            tempString += "\COOL2000.EXE"
            If File.Exists(tempString) Then
                location = tempString
            End If
        End If
    End If
    If location = "" Then
        ' This probe reads the key's unnamed default value, passing an empty value name, instead
        ' of a named MAINDIR value.
        tempString = Trim(BRRegistry.ReadString( _
                    BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, _
                    "Software\Syntrillium\CE96\MAINDIR", "", _
                    ""))
        If Trim(tempString) > "" Then
            tempString += "\COOL96.EXE"
            If File.Exists(tempString) Then
                location = tempString
            End If
        End If
    End If
    ___BRDebug.Append("Finish FindAudioEditor - " & tempString, DebugMode.Normal, DebugIndent.Outdent)

    ' Returns "" when no probe found an existing file, which SearchMediaEditor treats as failure.
    Return location

End Function

Private _SelectMediaEditorCommand As New DelegateCommand(AddressOf SelectMediaEditor)
Public ReadOnly Property SelectMediaEditorCommand() As DelegateCommand
    Get
        Return _SelectMediaEditorCommand
    End Get
End Property

''' <summary>
''' Opens a file dialog that starts in the folder of the current editor path, or in 32-bit Program
''' Files when no path is set, and stores the chosen executable.
''' </summary>
Private Sub SelectMediaEditor()
    Dim dlg As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog
    Dim result As Nullable(Of Boolean)
    With dlg
        .FileName = EditorFilename
        If .FileName > "" Then
            .InitialDirectory = Path.GetDirectoryName(Path.GetFullPath(.FileName))
        Else
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
        End If
        .DefaultExt = ".exe"
        .Filter = "Executable files (.exe)|*.exe"
        result = .ShowDialog()
        ' ShowDialog returns a nullable Boolean, and only an explicit True (confirm) updates
        ' EditorFilename. Cancel keeps the old value.
        If result = True Then
            Dim newValue As String = dlg.FileName
            EditorFilename = newValue
        End If
    End With
End Sub
#End Region

#Region "DelegateCommands"
    ''' <summary>
    ''' Typed as DelegateCommand(Of Window) so the binding can pass the owner window as the command
    ''' parameter for the folder browser.
    ''' </summary>
    Private _SelectSmoothEditTempFolderCommand As New DelegateCommand(Of Window)(AddressOf SelectSmoothEditTempFolder)
    Public ReadOnly Property SelectSmoothEditTempFolderCommand() As DelegateCommand(Of Window)
        Get
            Return _SelectSmoothEditTempFolderCommand
        End Get
    End Property
    ''' <summary>
    ''' Called when the Select button is clicked.  This should display a browse folder dialogue box.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SelectSmoothEditTempFolder(parentWindow As Window)
        Dim selectedFolder As String

        selectedFolder = BrowseForFolder.ShowDialog(parentWindow, "Select temporary files location", TemporaryFilesPath)
        ' An empty result, as from a cancelled browse, leaves TemporaryFilesPath unchanged.
        If selectedFolder > "" Then
            TemporaryFilesPath = selectedFolder
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns False only for a Nothing element and True otherwise. Each read passes the current
    ''' value as the fallback, and the generic return type follows that fallback's type.
    ''' </summary>
    Public Function SetXml(ByVal editorX As XElement) As Boolean

        If editorX Is Nothing Then Return False

        Me.IsEnabled = XmlFn.ReadSettingFromXml(editorX, "./isEnabled", Me.IsEnabled)

        ' only store these settings for info
        Me.EditorFilename = XmlFn.ReadSettingFromXml(editorX, "./editorFilename", Me.EditorFilename)
        ' PriorityClass is read back even though GetXML marks it as not user-changeable.
        Me.PriorityClass = XmlFn.ReadSettingFromXml(editorX, "./priorityClass", Me.PriorityClass)
        Me.UseTemporaryFilesPath = XmlFn.ReadSettingFromXml(editorX, "./useTemporaryFilesPath", Me.UseTemporaryFilesPath)
        Me.TemporaryFilesPath = XmlFn.ReadSettingFromXml(editorX, "./temporaryFilesPath", Me.TemporaryFilesPath)

        Return True

    End Function

    ''' <summary>
    ''' Builds a new element on every access. Booleans are written as "true"/"false" and the enum as
    ''' its name. Adding Nothing is ignored by XElement.Add, so blank paths produce no child element
    ''' at all.
    ''' </summary>
    Public ReadOnly Property GetXML As XElement
        Get
            Dim mediaEditorX As XElement = <mediaEditor/>

            mediaEditorX.Add(<isEnabled><%= Me.IsEnabled %></isEnabled>)
            ' this next section can not be changed by the user
            mediaEditorX.Add(<priorityClass><%= Me.PriorityClass %></priorityClass>) ' constant
            ' deprecated
            mediaEditorX.Add(If(String.IsNullOrWhiteSpace(Me.EditorFilename) = False, <editorFilename><%= Me.EditorFilename %></editorFilename>, Nothing))
            mediaEditorX.Add(<useTemporaryFilesPath><%= Me.UseTemporaryFilesPath %></useTemporaryFilesPath>)
            mediaEditorX.Add(If(String.IsNullOrWhiteSpace(Me.TemporaryFilesPath) = False, <temporaryFilesPath><%= Me.TemporaryFilesPath %></temporaryFilesPath>, Nothing))

            Return mediaEditorX

        End Get
    End Property

End Class
