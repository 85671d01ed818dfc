#Region "Events, Exceptions"
Public Class DirectoryException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, innerEx As Exception)
        MyBase.New(message, innerEx)
    End Sub
End Class

Public Class DirectoryEventArgs
    Inherits EventArgs

    Private _Contact As Contact
    Private _Reference As Integer

    ''' <summary>
    ''' Gets the Contact that was selected when the DeleteButtonClicked was raised
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Contact() As Contact
        Get
            Return _Contact
        End Get
    End Property

    ''' <summary>
    ''' Gets the Contact Reference of the Contact that is being deleted.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Reference() As Integer
        Get
            Return _Reference
        End Get
    End Property

    Public Sub New(ByVal theContact As Contact, ByVal theReference As Integer)
        _Contact = theContact
        _Reference = theReference
    End Sub

End Class

Public Class DirectoryOperationEventArgs
    Inherits EventArgs

    Private _Contact As Contact
    Private _Cancel As Boolean

    ''' <summary>
    ''' Gets the Contact in question
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Contact() As Contact
        Get
            Return _Contact
        End Get
    End Property

    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set(ByVal value As Boolean)
            _Cancel = value
        End Set
    End Property

    Public Sub New(ByVal theContact As Contact)
        _Contact = theContact
    End Sub

End Class
#End Region

''' <summary>
''' This class provides methods that may be required throughout the Directory (Common5, Engine, Manager Application, etc)
''' </summary>
''' <remarks></remarks>
Public Class DirectoryShared

    Friend Const DIRECTORY_DESCRIPTION As String = "GaldeLio Contacts and Users Directory"

#Region "Directory Shared - Shared Properties and Methods, usually static values"
    Public Const MYRIAD_PERSONALRANGE_START_DEFAULT As Integer = 4001
    Public Const MYRIAD_PERSONALRANGE_END_DEFAULT As Integer = 5999

#End Region

#Region "Directory Shared - Debug Methods"
    Public Shared Sub SetDebugMode(ByVal customFilePart As String, ByVal mode As DebugMode)
        If mode <> DebugMode.Off Then
            BRDebug.InitDebug(customFilePart, Nothing, mode)
            BRDebug.Append("Myriad Media Engine Debug Initialised", DebugMode.Normal, DebugIndent.None)
        End If
    End Sub
#End Region

#Region "Directory Shared - Private Methods"
    ''' <summary>
    ''' Gets the folder for the Directory v5 database files.  If Nothing or empty, this defaults to Profile1 for this Myriad Media Engine instance
    ''' </summary>
    ''' <param name="profile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetProfileFolder(Optional ByVal profile As String = "") As String
        If String.IsNullOrEmpty(profile) Then profile = "Profile1"

        Dim folderPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        folderPath = System.IO.Path.Combine(folderPath, "GaldeLio", "Profiles", profile, "Directory v5")

        Return folderPath
    End Function

#End Region

#Region "Directory Shared - Public Shared Methods"


    Public Shared Function CreateMd5Hash(clearText As String) As String
        If String.IsNullOrWhiteSpace(clearText) Then clearText = ""
        Dim sb As New System.Text.StringBuilder
        Using hasher = System.Security.Cryptography.MD5.Create
            Dim hash As Byte() = hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(clearText))
            For i As Integer = 0 To hash.Length - 1
                sb.Append(hash(i).ToString("X2"))
            Next
        End Using
        Return sb.ToString.ToLower()
    End Function

    Public Shared Function Md5IsSame(clearText As String, md5Text As String) As Boolean
        Return (String.Compare(CreateMd5Hash(clearText), md5Text, True) = 0)
    End Function

    ''' <summary>
    ''' Transforms the specified number into the Callback Key index
    ''' </summary>
    ''' <param name="number">Number that is assigned to the Callback Key within Workstation Playout, trims leading Zeroes</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateKeyFromPhoneNumber(number As String) As String

        If String.IsNullOrWhiteSpace(number) Then Return String.Empty

        'remove all non-numeric characters
        Dim numberT As String = number.Trim
        Dim numberChars As Char() = numberT.ToCharArray
        Dim resultChars = From c In numberChars Where IsNumeric(c)
        number = New String(resultChars.ToArray)

        'remove leading zeroes
        Do While Left(number, 1) = "0" : number = Mid(number, 2) : Loop
        Return number

    End Function
    Friend Shared Function CreateEditHistoryText() As String
        With System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat
            Dim utcNow = Date.UtcNow

            Return $"{utcNow.ToString(.LongDatePattern)} {utcNow.ToString(.ShortTimePattern)} {System.Environment.UserName} ({System.Environment.MachineName})"
        End With
    End Function

    ''' <summary>
    ''' Encrypts or decryptsthe OriginalText using the MMElement Code/Decode algorithm
    ''' </summary>
    ''' <param name="OriginalText">Text to Encrypt or Decrypt</param>
    ''' <param name="CaseSensitive">Ensures case is retained throughout encryption and decryption</param>
    ''' <returns>Encrypted or decrypted text</returns>
    ''' <remarks></remarks>
    Friend Shared Function CodeDecode(ByVal OriginalText As String, ByVal CaseSensitive As Boolean) As String

        Dim index As Integer
        Dim outval As Short

        If Not CaseSensitive Then OriginalText = OriginalText.ToUpper

        Dim retVal As String = ""
        Dim length As Integer = OriginalText.Length
        For index = 1 To length
            outval = 0

            Dim thisAsc As Short = Asc(Mid(OriginalText, index, 1))

            If (thisAsc And 1) Then
                outval = CShort(outval Or &H10)
            End If

            If (thisAsc And 2) Then
                outval = CShort(outval Or &H8)
            End If

            If (thisAsc And 4) Then
                outval = CShort(outval Or &H4)
            End If

            If (thisAsc And 8) Then
                outval = CShort(outval Or &H2)
            End If

            If (thisAsc And 16) Then
                outval = CShort(outval Or &H1)
            End If

            If (thisAsc And 32) Then
                outval = CShort(outval Or &H20)
            End If

            If (thisAsc And 64) Then
                outval = CShort(outval Or &H40)
            End If

            If (thisAsc And 128) Then
                outval = CShort(outval Or &H80)
            End If

            retVal = retVal & Chr(outval)
        Next index
        CodeDecode = retVal
    End Function

#End Region

#Region "Directory Shared - Public Shared Enums"
    ''' <summary>
    ''' Enumeration of permissions that the listener has with regards to the Media Files that are available in the 5xxxxx range in Myriad Playout
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum MyriadPlayoutPermissionsEnum
        MediaRangeStart = 101
        MediaRangeEnd = 109
        AllowEditPersonalMedia = 110

        'no metadata required for the following, these are escape points for Station Logins in Myriad Playout when inactive or off-schedule
        RestrictStationAccess = 201
        AllowedStationHours = 202
    End Enum
#End Region

End Class
