' Holds two media flags that can be serialized through data contracts. Setting them raises no
' PropertyChanged, since neither property calls NotifyPropertyChanged.
Imports System.ComponentModel
Imports System.Runtime.Serialization
<DataContract>
Public Class NewMediaSettings
    Implements INotifyPropertyChanged


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    ''' <summary>
    ''' With EmitDefaultValue False, a False flag is left out of the serialized output, and a
    ''' missing member reads back as False.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    Public Property RecordMediaLocally As Boolean

    <DataMember(EmitDefaultValue:=False)>
    Public Property AllowNonGlobalFormat As Boolean

End Class
