Namespace Commands

''' <summary>Computes the result from Performing a Command</summary>
Public MustInherit Class ExecutionerBase

#Region " Events "

    ''' <summary>
    ''' Raised only when Status actually changes value. Setting the same status again raises
    ''' nothing.
    ''' </summary>
    Public Event StatusChanged(sender As ExecutionerBase, e As StatusEventArgs)

#End Region

#Region " Enums "

    ''' <summary>The Status of the Command</summary>
    Public Enum StatusEnum
        ''' <summary>Pending</summary>
        Pending = 0
        ''' <summary>Executing</summary>
        Running = 1
        ''' <summary>Completed</summary>
        Completed = 2
    End Enum

#End Region

#Region " Event Class Definitions "

    ''' <summary>
    ''' Carries the status as it was when the event was raised. The field is public and writable, so
    ''' a handler can alter it for later handlers.
    ''' </summary>
    Public Class StatusEventArgs : Inherits EventArgs

        ''' <summary>The Status related to the Event</summary>
        Public Status As StatusEnum

    End Class

#End Region

#Region " Public Properties "

    ''' <summary>The Command Processor</summary>
    Public MustOverride Property Processor As ProcessorBase

    ''' <summary>
    ''' Starts at Pending, because Pending is the enum's zero value.
    ''' </summary>
    Private _Status As StatusEnum
    ''' <summary>The Status of the Command</summary>
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Set(value As StatusEnum)
            If Not _Status.Equals(value) Then
                _Status = value
                ' Raised after the field is stored, so handlers that read Status see the new
                ' value. Handlers run on the setter's thread before the setter returns.
                RaiseEvent StatusChanged(Me, New StatusEventArgs With {
                                         .Status = _Status})
            End If
        End Set
    End Property

    ''' <summary>
    ''' PerformResult is a structure, so this holds a copy. Changing a field on a value read from
    ''' Result does not update the stored one. Setting Result raises no event.
    ''' </summary>
    Private _Result As PerformResult
    ''' <summary>The Command Result</summary>
    Public Property Result As PerformResult
        Get
            Return _Result
        End Get
        Set(value As PerformResult)
            _Result = value
        End Set
    End Property

#End Region
#Region " Public Methods "

    ''' <summary>Performs the Command</summary>
    ''' <returns>The <see cref="PerformResult"/></returns>
    Public MustOverride Function PerformCommandInternal(commandText As String, commandCaption As String, source As ProcessorBase.CommandSourceEnum, sourceReference As Integer, setFinalResult As Boolean) As PerformResult

#End Region


End Class

''' <summary>The Result from Performing the Command</summary>
Public Structure PerformResult


#Region " Enums "

    ''' <summary>The overall Result of Performing the Command</summary>
    Public Enum ResultEnum
        ''' <summary>Unknown result</summary>
        Failed = 0
        '''<summary>Command is Empty</summary>
        CommandEmpty = 1
        '''<summary>The Verb is missing</summary>
        MissingVerb = 11
        '''<summary>The Verb is invalid</summary>
        InvalidVerb = 12
        '''<summary>The Parameter/s are missing</summary>
        MissingParameters = 21
        '''<summary>The Parameter/s are invalid</summary>
        InvalidParameter = 22
        ''' <summary>The supplied condition was not met, so some steps have been skipped</summary>
        InvalidIf = 31

        ''' <summary>Exit</summary>
        [Exit] = 16384
        ''' <summary>Unknown Command</summary>
        UnknownCommand = 32768
        ''' <summary>Successful Completion</summary>
        Success = 65536
    End Enum

#End Region

#Region " Public Variables "

    ''' <summary>The overall Result of Performing the Command</summary>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Result As ResultEnum

    ''' <summary>The Result Message</summary>
    <Newtonsoft.Json.JsonProperty(NullValueHandling:=(Newtonsoft.Json.NullValueHandling.Ignore))>
    Public ResultMessage As String

    ''' <summary>The Return Value</summary>
    <Newtonsoft.Json.JsonProperty(NullValueHandling:=(Newtonsoft.Json.NullValueHandling.Ignore))>
    Public ReturnValue As Object

    ''' <summary>The Command Text after it was processed</summary>
    <Newtonsoft.Json.JsonProperty(NullValueHandling:=(Newtonsoft.Json.NullValueHandling.Ignore))>
    Public CommandText As String

#End Region

#Region " Constructors "

    ''' <summary>Sets up the Result</summary>
    ''' <param name="result">The <see cref="ResultEnum"/> defining the outcome of performing the Command</param>
    Public Sub New(result As ResultEnum)
        ' Me.New() zeroes every field, so unset members are Nothing and Result starts as Failed
        ' (value 0) until assigned.
        Me.New()
        Me.Result = result
    End Sub

    ''' <summary>Sets up the Result</summary>
    ''' <param name="result">The <see cref="ResultEnum"/> defining the outcome of performing the Command</param>
    ''' <param name="resultMessage">The Message associated with the result</param>
    ''' <param name="returnValue">The Return Value</param>
    Public Sub New(result As ResultEnum,
                   resultMessage As String,
                   returnValue As Integer)
        Me.New()
        Me.Result = result
        Me.ResultMessage = resultMessage
        ' The Integer is boxed into ReturnValue. ToString then returns only its digits: a value of
        ' 5 gives "5", and Result and ResultMessage are not shown.
        Me.ReturnValue = returnValue
    End Sub

    ''' <summary>Sets up the Result</summary>
    ''' <param name="result">The <see cref="ResultEnum"/> defining the outcome of performing the Command</param>
    ''' <param name="resultMessage">The Message associated with the result</param>
    ''' <param name="returnValue">The Return Value</param>
    Public Sub New(result As ResultEnum,
                   resultMessage As String,
                   ByRef returnValue As String)
        ' A String argument selects this overload rather than the Object one. The string is stored
        ' as given and is not written back to the caller.
        Me.New()
        Me.Result = result
        Me.ResultMessage = resultMessage
        Me.ReturnValue = returnValue
    End Sub

    ''' <summary>Sets up the Result</summary>
    ''' <param name="result">The <see cref="ResultEnum"/> defining the outcome of performing the Command</param>
    ''' <param name="resultMessage">The Message associated with the result</param>
    ''' <param name="returnObject">The Return Object</param>
    Public Sub New(result As ResultEnum,
                   resultMessage As String,
                   returnObject As Object)
        Me.New()
        Me.Result = result
        Me.ResultMessage = resultMessage
        Me.ReturnValue = returnObject
    End Sub

    ''' <summary>Sets up the Result</summary>
    ''' <param name="result">The <see cref="ResultEnum"/> defining the outcome of performing the Command</param>
    ''' <param name="resultMessage">The Message associated with the result</param>
    Public Sub New(result As ResultEnum,
                   resultMessage As String)
        Me.New()
        Me.Result = result
        Me.ResultMessage = resultMessage
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>The string representation of the Result</summary>
    ''' <returns>The String representation of the Result</returns>
    Public Overrides Function ToString() As String

        ' quick checks
        If ReturnValue IsNot Nothing Then
            ' Any ReturnValue takes precedence, so Result and ResultMessage never appear in the
            ' text when it is set.
            Return ReturnValue.ToString
        ElseIf ResultMessage > "" Then
            ' Reached only for a non-empty message, because VB compares Nothing as "". For
            ' example, InvalidVerb with "No verb" gives "InvalidVerb, No verb".
            Return String.Format("{0}, {1}", Result.ToString, ResultMessage)
        Else
            ' Gives the member name, such as "Success". A Result holding an undefined value prints
            ' as its number.
            Return String.Format("{0}", Result.ToString)
        End If

    End Function

#End Region

End Structure

End Namespace
