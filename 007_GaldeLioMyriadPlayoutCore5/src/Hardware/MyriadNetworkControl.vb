Imports System.ComponentModel
Imports GaldeLio.Common5.Extensions

Namespace Hardware


''' <summary>A Line assignment for a Myriad Network Control</summary>
Public Class MyriadNetworkControl : Inherits LineAssignmentBase

#Region " Enums "

    ''' <summary>The Action related to the Myriad Network Control</summary>
    Public Enum ActionEnum
        ''' <summary>Split Break Completed</summary>
        <Description("Split Break Completed")>
        SplitBreakCompleted = 4096
        ''' <summary>Split Break Dumped</summary>
        <Description("Split Break Dumped")>
        SplitBreakDumped = 8192
    End Enum

#End Region

#Region " Public Properties - Overrides "

    ''' <summary>The Line Assignment Type</summary>
    ''' <returns>A <see cref="HardwareManagerBase.LineAssignmentTypeEnum"/></returns>
    Public Overrides ReadOnly Property AssignmentType As HardwareManagerBase.LineAssignmentTypeEnum
        Get
            Return HardwareManagerBase.LineAssignmentTypeEnum.MyriadNetworkControl
        End Get
    End Property

    ''' <summary>
    ''' Gives new instances a defined action, so IsValid holds even when XML supplies no action
    ''' element.
    ''' </summary>
    Private _Action As ActionEnum = ActionEnum.SplitBreakCompleted
    ''' <summary>The Action related to the Myriad Network Control</summary>
    Public Property Action As ActionEnum
        Get
            Return _Action
        End Get
        Set(value As ActionEnum)
            ' Notification fires only on a real change. Assigning the current action raises
            ' nothing.
            If Not _Action.Equals(value) Then
                _Action = value
                NotifyPropertyChanged("Action")
            End If
        End Set
    End Property

#End Region
#Region " Public Properties - Read Only - Overrides "

    ''' <summary>The XML Representation of the Line Assignment</summary>
    ''' <returns>A valid <see cref="XElement"/></returns>
    Public Overrides Property Xml As XElement
        Get

            ' Setup
            Dim mainNode As New XElement("myriadNetworkControl") : With mainNode
                ' The enum is written as its member name, for example "SplitBreakDumped". The
                ' setter below parses that name back.
                .Add(New XElement("action", Action))
            End With

            ' completed
            Return mainNode

        End Get
        Set(value As XElement)

            ' action parameter
            Dim Action = (From xml In value.Descendants("action") Select xml).FirstOrDefault
            ' Descendants matches at any depth, and only the first match is used. If there is no
            ' action element, the current Action is kept.
            If Action IsNot Nothing Then
                ' Case is ignored, and numeric text also parses, including numbers that are not
                ' members. The property is passed ByRef, so the setter runs afterwards. On a
                ' failed parse TryParse writes 0, which IsValid reports as invalid.
                [Enum].TryParse(Action.Value, True, Me.Action)
            End If

        End Set
    End Property

#End Region

#Region " Public Methods - Overrides "

    ''' <summary>Indicates if the Supplied assignment details is the same as this one</summary>
    ''' <param name="assignment">The <see cref="LineAssignmentBase"/> to check</param>
    ''' <returns>True if the assignments are same, false otherwise</returns>
    Public Overrides Function IsSame(assignment As LineAssignmentBase) As Boolean

        ' different assignment type
        If assignment.AssignmentType <> AssignmentType Then
            ' The cast below depends on this check. An assignment of another type that reached the
            ' cast would throw.
            Return False
        End If

        ' same action
        Return CType(assignment, MyriadNetworkControl).Action = Action

    End Function

#End Region

#Region " Constructors "

    ''' <summary>Instantiates the Line Assignment</summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Instantiates the Line Assignment</summary>
    ''' <param name="action">The <see cref="ActionEnum"/></param>
    Public Sub New(ByVal action As ActionEnum)
        MyBase.New()
        ' Goes through the property setter. Passing SplitBreakCompleted matches the default, so no
        ' notification is raised.
        Me.Action = action
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>The Summary of this assignment</summary>
    ''' <returns>A String value</returns>
    Public Overrides Function ToString() As String
        Return String.Format("{0} Myriad Network Control ", EnumFunctions.EnumDescription(Action))
    End Function

#End Region
#Region " Public Properties - Read Only "

    ''' <summary>Validates the Line Assignment Details</summary>
    ''' <returns>Boolean indicating if the Line Assignment is valid</returns>
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            ' False for any value that is not a member, including 0 and the combination 4096 +
            ' 8192 = 12288.
            Return [Enum].IsDefined(GetType(ActionEnum), Action)
        End Get
    End Property

#End Region

End Class

End Namespace
