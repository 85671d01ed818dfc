' Holds the details that describe one database: its kind, a sub-type number, connection path,
' name, description, version, and when and by what software it was last opened. The class only
' stores values; the constructor starts every string as empty rather than Nothing, so callers
' reading the strings, including ToString, get text.
Namespace Common5
    Public Class DatabaseDescription

        ''' <summary>
        ''' Only the strings are set here, so DatabaseType starts at 0, which matches none of the
        ''' named enum members, and Version starts at 0.
        ''' </summary>
        Public Sub New()
            DBConnect = ""
            DBName = ""
            Description = ""

            LastAccessedSoftware = "" '<<Yes, Default to NOTHING>>
        End Sub

        ''' <summary>
        ''' Every member has an explicit value and they are declared out of numeric order, so moving
        ''' a declaration changes nothing, but renumbering one changes what any Integer cast or
        ''' comparison sees.
        ''' </summary>
        Public Enum DatabaseTypeEnum As Integer
            'Note: Max 2147483647 by definition of the C# system Int32
            Any = -1
            ''' <summary>Given to a description whose stored type cannot be read.</summary>
            [Error] = 1

            ''' <summary>
            ''' The Description attribute gives display text for the members that carry it; members
            ''' without one have no such text.
            ''' </summary>
            <System.ComponentModel.Description("Contacts and Users v3")> _
            Directory = 10
            AutoTrackv3 = 11
            Advertsv3 = 12

            ''' <summary>Station DB v4 (for testing only)</summary>
            ''' <remarks></remarks>
            <System.ComponentModel.Description("Myriad v4")> _
            StationDB4 = 22

            ''' <summary>Station DB v5</summary>
            ''' <remarks></remarks>
            <System.ComponentModel.Description("Myriad v5")> _
            MyriadDB5 = 25

            ''' <summary>
            ''' Adverts is 2 even though it is declared after members numbered 10 and above.
            ''' </summary>
            Adverts = 2
            MV26QNXT = 14
            Scoopv3 = 19
            ''' <summary>Scoop v4</summary>
            ''' <remarks></remarks>
            <System.ComponentModel.Description("Myriad News v4")> _
            Scoopv4 = 20
            Nexusv1 = 31
            ''' <summary>Common Data Database v4</summary>
            ''' <remarks></remarks>
            <System.ComponentModel.Description("Myriad Common Data v4")> _
            MyriadData4 = 51

            ''' <summary>Merges logging, maintenance, and migration info packages into one DB.</summary>
            <System.ComponentModel.Description("Myriad Logging v5")> _
            MyriadLogging5 = 55

            ''' <summary>Aircheck & Playlist Database v5</summary>
            ''' <remarks></remarks>
            <System.ComponentModel.Description("Myriad News v5")> _
            MyriadNews5 = 65

        End Enum


        Private _DatabaseType As DatabaseTypeEnum
        Public Property DatabaseType() As DatabaseTypeEnum
            Get
                Return _DatabaseType
            End Get
            Set(ByVal value As DatabaseTypeEnum)
                _DatabaseType = value
            End Set
        End Property

        ''' <summary>
        ''' A plain Integer with no enum behind it, so any value is accepted.
        ''' </summary>
        Private _DatabaseSubType As Integer
        Public Property DatabaseSubType As Integer
            Get
                Return _DatabaseSubType
            End Get
            Set(ByVal value As Integer)
                _DatabaseSubType = value
            End Set
        End Property


        ''' <summary>
        ''' The DB prefix is used as is; the doc comment reads this as a file path on the local
        ''' computer.
        ''' </summary>
        Private _DBConnect As String
        ''' <summary>
        ''' Database file path relevant to the computer
        ''' </summary>
        Public Property DBConnect() As String
            Get
                Return _DBConnect
            End Get
            Set(ByVal value As String)
                _DBConnect = value
            End Set
        End Property

        Private _DBName As String
        Public Property DBName() As String
            Get
                Return _DBName
            End Get
            Set(ByVal value As String)
                _DBName = value
            End Set
        End Property


        Private _Description As String
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        Private _Version As Single
        Public Property Version() As Single
            Get
                Return _Version
            End Get
            Set(ByVal value As Single)
                _Version = value
            End Set
        End Property

        Private _LastAccessedDateTime As DateTime
        Public Property LastAccessedDateTime() As DateTime
            Get
                Return _LastAccessedDateTime
            End Get
            Set(ByVal value As DateTime)
                _LastAccessedDateTime = value
            End Set
        End Property

        ''' <summary>
        ''' ToLocalTime works from the stored value's Kind: a Utc value is shifted into the local
        ''' zone, a Local value is returned unchanged, and an Unspecified value is treated as UTC.
        ''' </summary>
        Public ReadOnly Property LastAccessedDateTimeLocal() As DateTime
            Get
                Return LastAccessedDateTime.ToLocalTime
            End Get
        End Property

        Private _LastAccessedSoftware As String
        Public Property LastAccessedSoftware() As String
            Get
                Return _LastAccessedSoftware
            End Get
            Set(ByVal value As String)
                _LastAccessedSoftware = value
            End Set
        End Property


        ''' <summary>
        ''' Wraps each value in single quotes: DBName "News" with Description "Main" gives 'News'
        ''' 'Main', and a fresh instance gives '' ''.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("'{0}' '{1}'", DBName, Description)
        End Function

    End Class
End Namespace
