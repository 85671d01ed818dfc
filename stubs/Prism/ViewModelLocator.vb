' Stand-in for Prism.Mvvm.ViewModelLocator (Prism): AutoWireViewModel gives a view the view model
' the naming convention finds in the view's assembly (X.Views.NameView -> X.ViewModels.NameViewModel,
' or NameView -> NameViewModel beside it), made with its parameterless constructor; a view without
' such a view model keeps its DataContext.
Imports System.Windows

<Assembly: Markup.XmlnsDefinition("http://prismlibrary.com/", "Prism.Mvvm")>

Namespace Prism.Mvvm

    Public NotInheritable Class ViewModelLocator

        Public Shared ReadOnly AutoWireViewModelProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "AutoWireViewModel", GetType(Boolean?), GetType(ViewModelLocator), New PropertyMetadata(Nothing, AddressOf OnAutoWireViewModelChanged))

        Private Sub New()
        End Sub

        Public Shared Function GetAutoWireViewModel(view As DependencyObject) As Boolean?
            Return CType(view.GetValue(AutoWireViewModelProperty), Boolean?)
        End Function

        Public Shared Sub SetAutoWireViewModel(view As DependencyObject, value As Boolean?)
            view.SetValue(AutoWireViewModelProperty, value)
        End Sub

        ''' <summary>The view model type the convention names for a view type, or Nothing.</summary>
        Public Shared Function GetViewModelType(viewType As Type) As Type
            Dim viewName As String = viewType.FullName.Replace(".Views.", ".ViewModels.")
            Dim viewModelName As String = viewName & If(viewName.EndsWith("View", StringComparison.Ordinal), "Model", "ViewModel")
            Return viewType.Assembly.GetType(viewModelName, False)
        End Function

        Private Shared Sub OnAutoWireViewModelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim view = TryCast(d, FrameworkElement)
            Dim wire = CType(e.NewValue, Boolean?)
            If view Is Nothing OrElse Not wire.GetValueOrDefault() Then Return
            Dim viewModelType As Type = GetViewModelType(view.GetType())
            If viewModelType Is Nothing OrElse viewModelType.GetConstructor(Type.EmptyTypes) Is Nothing Then Return
            view.DataContext = Activator.CreateInstance(viewModelType)
        End Sub

    End Class

End Namespace
