Imports System.Windows
Imports System.Windows.Input

Namespace Common5.Help
    ''' <summary>
    ''' The help provider wraps the HTML help (CHM) support and
    ''' helps integrate it into the application to provide a context sensitive help system.
    ''' </summary>
    Public Class HelpProvider

        Private Shared _SharedMetrics As Metrics.ObjectWatcher
        Private Shared _HelpFilename As String

        ''' <summary>
        ''' Identifies the attached help topic, used when the user presses
        ''' <see cref="ApplicationCommands.Help"/> over an element.
        ''' </summary>
        Public Shared ReadOnly HelpTopicProperty As DependencyProperty = DependencyProperty.RegisterAttached("HelpTopic", GetType(String), GetType(HelpProvider))

        ''' <summary>
        ''' Initializes the help provider.
        ''' </summary>
        Shared Sub New()
            'Setup the help filename
            '-----------------------
            Try
                ' Runs once before any shared member is first used, so the class-wide Help binding
                ' below exists only after that. GetEntryAssembly can return Nothing, and the
                ' failing GetName call then lands in the catch.
                Dim asm = System.Reflection.Assembly.GetEntryAssembly
                ' This is a relative path: an entry assembly named Studio gives Docs/Studio.chm.
                _HelpFilename = "Docs/" & asm.GetName().Name & ".chm"
            Catch ex As Exception
                _HelpFilename = "HelpFile.chm"
            End Try
            ' watch for all CommandBindings for the ApplicationCommands.Help command to be invoked against FrameworkElements
            CommandManager.RegisterClassCommandBinding(GetType(FrameworkElement), New CommandBinding(ApplicationCommands.Help, AddressOf ShowHelpExecuted, AddressOf ShowHelpCanExecute))
        End Sub

        '----------------------------------------------
        ' ShowHelpCanExecute
        ' This function will only allow the help command to be executed if the sender has a HelpTopic set
        '----------------------------------------------
        ' Parameters:
        '	sender As Object	: The sender object
        '	e As CanExecuteRoutedEventArgs	: The CanExecute event argument
        '----------------------------------------------
        Private Shared Sub ShowHelpCanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
            ' if the FrameworkElement.HelpTopicProperty is set allow the execution
            If GetHelpTopic(TryCast(sender, FrameworkElement)) IsNot Nothing Then
                ' Only an element whose topic is not Nothing enables Help. Leaving CanExecute
                ' False lets the command route on to an ancestor that has a topic.
                e.CanExecute = True
            End If
        End Sub

        '----------------------------------------------
        ' ShowHelpExecuted
        ' This function is called when the Help command is executed
        '----------------------------------------------
        ' Parameters:
        '	sender As Object	: The sender object
        '	e As ExecutedRoutedEventArgs	: The Executed event argument
        '----------------------------------------------
        Private Shared Sub ShowHelpExecuted(sender As Object, e As ExecutedRoutedEventArgs)
            ' Retrieve the id
            Dim id As String = GetHelpTopic(TryCast(sender, FrameworkElement))

            ' launch the help using the HelpProvider
            ShowHelpTopic(id)
        End Sub

        '''<summary>
        ''' Gets the name of the CHM file to use when loading the help topics.
        ''' <remarks>This defaults to Docs/{entry assembly name}.chm, or HelpFile.chm if that name cannot be read.  Set it once on startup to override the default.</remarks>
        '''</summary>
        Public Shared Property HelpFilename() As String
            Get
                Return _HelpFilename
            End Get
            Set(ByVal value As String)
                ' Both show methods read this on every call, so a new value applies from the next
                ' help request.
                _HelpFilename = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the help topic used for the specified FrameworkElement
        ''' </summary>
        ''' <param name="obj">FrameworkElement</param>
        ''' <returns>String</returns>
        Public Shared Function GetHelpTopic(ByVal obj As DependencyObject) As String
            ' An unset topic reads back as Nothing, which disables Help. An empty string still
            ' enables it, and then opens the table of contents.
            Return CStr(obj.GetValue(HelpTopicProperty))
        End Function

        ''' <summary>
        ''' Sets the help topic used for the specified FrameworkElement
        ''' </summary>
        ''' <param name="obj">FrameworkElement</param>
        ''' <param name="value">String : The help topic</param>
        Public Shared Sub SetHelpTopic(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(HelpTopicProperty, value)
        End Sub

        Public Shared Sub ShowHelpTableOfContents()
            ' Created on the first help request and shared with ShowHelpTopic.
            If _SharedMetrics Is Nothing Then _SharedMetrics = New Metrics.ObjectWatcher(New HelpProvider)
            _SharedMetrics.TrackEvent("ShowHelpTableOfContents")

            System.Windows.Forms.Help.ShowHelp(Nothing, _HelpFilename, System.Windows.Forms.HelpNavigator.TableOfContents)
        End Sub

        ''' <summary>
        ''' Show the specified help topic to the user.
        ''' </summary>
        ''' <param name="helpTopic"></param>
        Public Shared Sub ShowHelpTopic(helpTopic As String)
            ' Nothing or an empty topic opens the table of contents instead of a topic page.
            If String.IsNullOrEmpty(helpTopic) Then
                ShowHelpTableOfContents()
                Return
            End If

            If _SharedMetrics Is Nothing Then _SharedMetrics = New Metrics.ObjectWatcher(New HelpProvider)
            ' The topic is tracked as passed in, before the clean-up below.
            _SharedMetrics.TrackEvent("ShowHelpTopic", Metrics.GetPropertiesFromPairsArray(New String() {"helpTopic", helpTopic}), Nothing)

            ' remove any trailing "."
            If (helpTopic.LastIndexOf(".") = helpTopic.Length - 1) Then
                ' LastIndexOf finds the last dot, so any topic ending in a dot loses it:
                ' "Intro." becomes "Intro" and "v5.Intro." becomes "v5.Intro". An empty topic would also
                ' match (-1 = 0 - 1), which the check above rules out.
                helpTopic = helpTopic.Substring(0, helpTopic.Length - 1)
            End If
            ' Each of space \ / : * ? " > < | becomes "_", and ".htm" is appended unless already
            ' present. So "Play List: Setup" becomes "Play_List__Setup.htm" and "Setup.html" stays
            ' as is. The presence check reads the topic before the replacements.
            helpTopic = helpTopic.Replace(" ", "_").Replace("\", "_").Replace("/", "_") _
                    .Replace(":", "_").Replace("*", "_").Replace("?", "_").Replace("""", "_") _
                    .Replace(">", "_").Replace("<", "_").Replace("|", "_") _
                    & If(helpTopic.IndexOf(".htm") = -1, ".htm", "")

            'Help file name
            System.Windows.Forms.Help.ShowHelp(Nothing, _HelpFilename, System.Windows.Forms.HelpNavigator.Topic, helpTopic)
        End Sub

    End Class
End Namespace
