''' <summary>
''' The attribute's background as one of MyriadColourList.AllColours, for the station attributes
''' window's colour list.
''' </summary>
Partial Public Class StationAttribute

    ''' <summary>
    ''' The listed colour equal to BackColor, or Nothing when none is set or it is not listed;
    ''' setting it sets BackColor.
    ''' </summary>
    Public Property CurrentMyriadColour As MyriadColour
        Get
            If Not BackColor.HasValue Then Return Nothing
            Return MyriadColourList.AllColours.FirstOrDefault(Function(listed) listed.Color = BackColor.Value)
        End Get
        Set(value As MyriadColour)
            BackColor = value?.Color
            NotifyPropertyChanged(NameOf(CurrentMyriadColour))
        End Set
    End Property

End Class
