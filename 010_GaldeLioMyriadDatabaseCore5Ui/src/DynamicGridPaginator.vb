' Lays rows of strings out as fixed-size WPF Grid pages built from a page DataTemplate, and hands
' them out through the DocumentPaginator contract. The constructor only stores the inputs.
' CreatePages must run before PageCount or GetPage are used, because both only read the page list
' it fills. Every page comes from the template, which must have a Grid root with TitleTextBlock,
' ResultsGrid and PageNumberTextBlock; HeaderStackPanel is optional. Rows are measured one at a
' time and moved to a fresh page when they would not fit, and page numbers are written once the
' total is known.
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class DynamicGridPaginator
    Inherits DocumentPaginator

    ''' <summary>
    ''' Describes one printed column: the header caption, the Grid column width and the alignment
    ''' given to that column's cells.
    ''' </summary>
    Public Class ColumnDef
        ''' <summary>
        ''' Used as the column header.
        ''' </summary>
        Public Property Caption As String

        ''' <summary>
        ''' Width of the column.
        ''' </summary>
        Public Property Width As GridLength

        ''' <summary>
        ''' - System.Windows.TextAlignment.Left: default value.
        ''' - System.Windows.TextAlignment.Right: align text to the right.
        ''' - System.Windows.TextAlignment.Center: align the text in the center. 
        ''' - System.Windows.TextAlignment.Justify: align the text evenly in each line. TextWrapping should be set to Wrap for this to work. 
        ''' </summary>
        Public Property Alignment As TextAlignment

        Public Sub New(ByVal columnCaption As String, ByVal columnWidth As GridLength, ByVal columnAlignment As TextAlignment)
            Caption = columnCaption
            Width = columnWidth
            Alignment = columnAlignment
        End Sub
    End Class

    ''' <summary>
    ''' Applied to each page's ResultsGrid when its header row is built.
    ''' </summary>
    Public Property ResultsGridMargin As Thickness = New Thickness(20)
    Public Property TableHeaderBackground As New SolidColorBrush(Colors.LightGray)
    ''' <summary>
    ''' Used on even-numbered rows, counting from 1, so the second, fourth and later rows are
    ''' shaded.
    ''' </summary>
    Public Property AlternatingRowBackground As New SolidColorBrush(Color.FromRgb(238, 238, 238))

    ''' <summary>
    ''' Stays empty until CreatePages runs, so PageCount is 0 before then.
    ''' </summary>
    Dim _pages As New List(Of DocumentPage)
    Dim _columns As List(Of ColumnDef)
    ''' <summary>
    ''' Each inner list is one row whose values map by index to _columns, so a row may not hold more
    ''' values than there are columns.
    ''' </summary>
    Dim _values As List(Of List(Of String))
    Dim _title As String
    Dim _pageTemplate As DataTemplate

    ''' <summary>
    ''' The lists are stored as given, not copied, so changes made before CreatePages are included.
    ''' </summary>
    Public Sub New(columns As List(Of ColumnDef), values As List(Of List(Of String)), title As String, pageSize As Size, pageTemplate As DataTemplate)
        ' Copy inputs to class variables
        _columns = columns
        _values = values
        _title = title
        _pageTemplate = pageTemplate

        ' Save the page size as a member
        Me.PageSize = pageSize
    End Sub

#Region "DocumentPaginator Base Overrides"

    Public Overrides ReadOnly Property IsPageCountValid As Boolean
        Get
            ' Always valid, because all pages are built up front by CreatePages rather than on
            ' demand.
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property PageCount As Integer
        Get
            Return _pages.Count
        End Get
    End Property

    ' Set the size, in 1/96" (WPF logical units) of a page in the report
    Private _PageSize As Size
    Public Overrides Property PageSize() As System.Windows.Size
        Get
            Return _PageSize
        End Get
        Set(ByVal value As System.Windows.Size)
            _PageSize = value
        End Set
    End Property

    Public Overrides ReadOnly Property Source As Documents.IDocumentPaginatorSource
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Function GetPage(ByVal pageNumber As Integer) As System.Windows.Documents.DocumentPage
        ' Numbers out of range, including any number asked for before CreatePages, return
        ' DocumentPage.Missing instead of throwing.
        If pageNumber < 0 Or pageNumber >= Me.PageCount Then
            Return System.Windows.Documents.DocumentPage.Missing
        End If

        Return _pages(pageNumber)

    End Function

#End Region

    Public Sub CreatePages()
        ' Clearing first makes a repeated call rebuild the pages instead of appending to them.
        _pages.Clear()

        ' With no columns or no rows, no pages are made and PageCount stays 0.
        If _columns Is Nothing OrElse _columns.Count = 0 OrElse _values Is Nothing OrElse _values.Count = 0 Then
            Return
        End If

        ' newGridPage appends every page it creates here, in order, for the final numbering pass.
        Dim result As New List(Of Grid)
        Dim newGridPage As Func(Of Grid) =
            Function()
                Dim gridPage = DirectCast(_pageTemplate.LoadContent(), Grid)
                gridPage.Width = PageSize.Width
                gridPage.Height = PageSize.Height

                Dim titleTextBlock = DirectCast(gridPage.FindName("TitleTextBlock"), TextBlock)
                titleTextBlock.Text = _title

                ' Measuring and arranging at the page size sets DesiredSize, which later steps use
                ' as the available size for measuring.
                gridPage.Measure(Me.PageSize)
                gridPage.Arrange(New Rect(0, 0, gridPage.Width, gridPage.Height))
                result.Add(gridPage)

                Return gridPage
            End Function

        ' Header captions go in row 0, with one ColumnDefinition per column, so data rows start at
        ' row index 1.
        Dim addRowDefinition As Action(Of Grid) =
            Sub(theRowGrid As Grid)
                'add rowDefinition and define margin
                theRowGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
                theRowGrid.Margin = ResultsGridMargin

                'add the column headers for the row using special header formatting
                For iCol = 0 To _columns.Count - 1
                    Dim theColumnDef = _columns(iCol)
                    Dim tb As New TextBlock With {.Padding = New Thickness(2, 0, 0, 0), .Background = TableHeaderBackground, .FontWeight = Windows.FontWeights.Bold, .Text = theColumnDef.Caption}
                    'assign column caption
                    theRowGrid.Children.Add(tb)
                    Grid.SetColumn(tb, iCol)
                    'assign column width to array
                    theRowGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = _columns(iCol).Width})
                Next
            End Sub

        ' The first page also serves as the measuring reference for all rows, since every page
        ' shares the template and size.
        Dim firstPage As Grid = newGridPage()
        Dim headerStackPanel = DirectCast(firstPage.FindName("HeaderStackPanel"), StackPanel)
        Dim headerHeight As Double
        If Not headerStackPanel Is Nothing Then
            headerStackPanel.Measure(firstPage.DesiredSize)
            headerHeight = headerStackPanel.DesiredSize.Height
        End If

        Dim pageNumberTextBlock = DirectCast(firstPage.FindName("PageNumberTextBlock"), TextBlock)
        Dim pageNumberHeight As Double
        If Not pageNumberTextBlock Is Nothing Then
            ' Placeholder text lets the footer height be measured before the real page count is
            ' known.
            pageNumberTextBlock.Text = "Page 1 of 1"
            pageNumberTextBlock.Measure(firstPage.DesiredSize)
            pageNumberHeight = pageNumberTextBlock.DesiredSize.Height
        End If

        ' Height left for results is the page height minus header and footer heights; either
        ' height is 0 when its element is absent.
        Dim maxStripHeight = New Size(firstPage.DesiredSize.Width, firstPage.DesiredSize.Height - headerHeight - pageNumberHeight)

        Dim nextStrip = DirectCast(firstPage.FindName("ResultsGrid"), Grid)

        Call addRowDefinition(nextStrip)


        ' Grid row for the next data row; row 0 holds the headers.
        Dim iRow As Integer = 1
        For rowNum = 1 To _values.Count
            Dim rowHeight As Double = 0
            Dim textBlocks As New List(Of TextBlock)

            Dim rowValues = _values(rowNum - 1)
            For valueNum = 1 To rowValues.Count
                'determine maximum height of row
                Dim tb As New TextBlock With {.Padding = New Thickness(5), .Text = rowValues(valueNum - 1), .TextWrapping = TextWrapping.Wrap, .TextAlignment = _columns(valueNum - 1).Alignment}
                If (rowNum Mod 2) = 0 Then tb.Background = AlternatingRowBackground 'override background formatting for alternating rows
                Grid.SetColumn(tb, valueNum - 1)
                ' The row's height is the tallest of its measured cells.
                tb.Measure(firstPage.DesiredSize)

                If tb.DesiredSize.Height > rowHeight Then
                    rowHeight = tb.DesiredSize.Height
                End If

                textBlocks.Add(tb)
            Next

            nextStrip.Measure(firstPage.DesiredSize)
            ' Example: with an available height of 900, a grid already 800 tall and an 80-high
            ' row, 880 exceeds 900 − 30 = 870, so the row starts a new page; the 30 units are
            ' extra slack.
            If (nextStrip.DesiredSize.Height + rowHeight) > (maxStripHeight.Height - 30) Then
                'this row would extend past maximum page height, so lets start a new page for this row
                firstPage = newGridPage()
                nextStrip = DirectCast(firstPage.FindName("ResultsGrid"), Grid)
                addRowDefinition(nextStrip)
                ' Restarts just below the new page's header row.
                iRow = 1
            End If

            'add the row definition
            nextStrip.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

            'add the textblocks for row values
            For Each tb In textBlocks
                ' The row is placed only after the page decision, so it lands on whichever grid
                ' ended up current.
                Grid.SetRow(tb, iRow)
                nextStrip.Children.Add(tb)
            Next

            iRow += 1
        Next

        'format page numbers
        For i = 0 To result.Count - 1
            Dim gridPage = result(i)
            Dim pageNumberTextBlock2 = DirectCast(gridPage.FindName("PageNumberTextBlock"), TextBlock)
            ' For example, the third of five pages reads "Page 3 of 5".
            pageNumberTextBlock2.Text = $"Page {i + 1} of {result.Count}"
            ' Lays out the changed footer text before the grid is wrapped in a DocumentPage.
            gridPage.UpdateLayout()
        Next
        'convert pages to DocumentPages and add to pages
        _pages.AddRange(result.Select(Function(g) New DocumentPage(g)))

    End Sub
End Class
