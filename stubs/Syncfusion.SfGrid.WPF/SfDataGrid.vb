' Stand-in for the Syncfusion WPF data grid (SfDataGrid and the types around it), which no package
' source here serves. Only the members DoubleDips uses are here; the real work is handed to WPF's
' own DataGrid, which the control shows as its content.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Syncfusion.UI.Xaml.ScrollAxis

Namespace Syncfusion.UI.Xaml.Grid

    Public Enum NewRowPosition
        None
        Bottom
    End Enum

    Public Enum ColumnSizerType
        None
        Auto
        AutoWithLastColumnFill
    End Enum

    Public Enum GridNavigationMode
        Cell
        Row
    End Enum

    Public Enum PrintScaleOptions
        NoScaling
        FitAllRowsonOnePage
    End Enum

    Public Class PrintSettings
        Public Property PrintScaleOption As PrintScaleOptions
        Public Property AllowColumnWidthFitToPrintPage As Boolean = True
    End Class

    Public Class GridCellDoubleTappedEventArgs
        Inherits EventArgs
        Public Property RowColumnIndex As RowColumnIndex
    End Class

    Public Class CurrentCellValueChangedEventArgs
        Inherits EventArgs
        Public Property RowColumnIndex As RowColumnIndex
    End Class

    Public Class Record
        Public Property Data As Object
    End Class

    ''' <summary>
    ''' The rows as the grid shows them, after sorting and filtering.
    ''' </summary>
    Public Class RecordsView
        Private ReadOnly m_Items As ItemCollection

        Friend Sub New(Items As ItemCollection)
            m_Items = Items
        End Sub

        Public ReadOnly Property Records As List(Of Record)
            Get
                Return m_Items.Cast(Of Object).Select(Function(o) New Record With {.Data = o}).ToList
            End Get
        End Property
    End Class

    Public Class SfDataGrid
        Inherits ContentControl

        Private WithEvents m_Grid As New DataGrid With {.AutoGenerateColumns = False, .CanUserAddRows = False}
        Private m_AllowEditing As Boolean = True
        Private m_Syncing As Boolean

        ''' <summary>
        ''' Row indices count the header row as 0; column indices are positions in the order the
        ''' columns were declared.
        ''' </summary>
        Public Event CellDoubleTapped As EventHandler(Of GridCellDoubleTappedEventArgs)
        Public Event CurrentCellValueChanged As EventHandler(Of CurrentCellValueChangedEventArgs)

        Public ReadOnly Property Columns As New GridColumns
        Public Property PrintSettings As New PrintSettings
        Public Property SelectionSkipMode As String
        ''' <summary>
        ''' Stored only. Unlike Syncfusion, no group drop area is ever shown, whatever this holds.
        ''' </summary>
        Public Property ShowGroupDropArea As Boolean

        Public Sub New()
            Content = m_Grid
            AddHandler Columns.CollectionChanged, AddressOf SyncColumns
        End Sub

        Public Property ItemsSource As IEnumerable
            Get
                Return m_Grid.ItemsSource
            End Get
            Set(value As IEnumerable)
                m_Grid.ItemsSource = value
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return m_Grid.SelectedIndex
            End Get
            Set(value As Integer)
                m_Grid.SelectedIndex = value
            End Set
        End Property

        Public ReadOnly Property View As RecordsView
            Get
                Return New RecordsView(m_Grid.Items)
            End Get
        End Property

        Public Property AddNewRowPosition As NewRowPosition
            Get
                Return If(m_Grid.CanUserAddRows, NewRowPosition.Bottom, NewRowPosition.None)
            End Get
            Set(value As NewRowPosition)
                ' Any value other than None turns on WPF's add-row at the bottom. Syncfusion also
                ' offers top and fixed positions, which this stub lacks.
                m_Grid.CanUserAddRows = value <> NewRowPosition.None
            End Set
        End Property

        ''' <summary>
        ''' The default for columns whose own AllowEditing is not set.
        ''' </summary>
        Public Property AllowEditing As Boolean
            Get
                Return m_AllowEditing
            End Get
            Set(value As Boolean)
                m_AllowEditing = value
                ' Here AllowEditing also decides whether rows can be deleted. In Syncfusion that
                ' is a separate AllowDeleting property.
                m_Grid.CanUserDeleteRows = value
                SyncColumns(Nothing, Nothing)
            End Set
        End Property

        Public Property ColumnSizer As ColumnSizerType
            Get
                Return If(m_Grid.ColumnWidth.IsAuto, ColumnSizerType.Auto, ColumnSizerType.None)
            End Get
            Set(value As ColumnSizerType)
                ' AutoWithLastColumnFill gives the same Auto widths as Auto here and reads back as
                ' Auto. Unlike Syncfusion, the last column is not stretched to fill the grid. None
                ' becomes SizeToHeader.
                m_Grid.ColumnWidth = If(value = ColumnSizerType.None, DataGridLength.SizeToHeader, DataGridLength.Auto)
            End Set
        End Property

        Public Property IsAutoGenerateColumnsEnabled As Boolean
            Get
                Return m_Grid.AutoGenerateColumns
            End Get
            Set(value As Boolean)
                m_Grid.AutoGenerateColumns = value
            End Set
        End Property

        Public Property NavigationMode As GridNavigationMode
            Get
                Return If(m_Grid.SelectionUnit = DataGridSelectionUnit.Cell, GridNavigationMode.Cell, GridNavigationMode.Row)
            End Get
            Set(value As GridNavigationMode)
                m_Grid.SelectionUnit = If(value = GridNavigationMode.Cell, DataGridSelectionUnit.Cell, DataGridSelectionUnit.FullRow)
            End Set
        End Property

        Public Property SelectionBrush As Brush
            Get
                Return TryCast(m_Grid.Resources(SystemColors.HighlightBrushKey), Brush)
            End Get
            Set(value As Brush)
                m_Grid.Resources(SystemColors.HighlightBrushKey) = value
            End Set
        End Property

        Public Sub ScrollInView(RowColumnIndex As RowColumnIndex)
            m_Grid.ScrollIntoView(m_Grid.Items(RowColumnIndex.RowIndex - 1))
        End Sub

        ''' <summary>
        ''' Puts the DataGrid's columns in the collection's order.
        ''' </summary>
        Private Sub SyncColumns(sender As Object, e As NotifyCollectionChangedEventArgs)
            If m_Syncing Then Return
            m_Syncing = True
            For Each dc In m_Grid.Columns.Except(Columns.Select(Function(c) CType(c.Column, DataGridColumn))).ToList
                m_Grid.Columns.Remove(dc)
            Next
            For i As Integer = 0 To Columns.Count - 1
                Dim gc As GridColumn = Columns(i)
                If Not m_Grid.Columns.Contains(gc.Column) Then m_Grid.Columns.Add(gc.Column)
                If Not gc.AllowEditing.HasValue Then gc.Column.IsReadOnly = Not m_AllowEditing
                gc.Column.DisplayIndex = i
            Next
            m_Syncing = False
        End Sub

        ''' <summary>
        ''' A column dragged to another place moves in the collection too.
        ''' </summary>
        Private Sub m_Grid_ColumnReordered(sender As Object, e As DataGridColumnEventArgs) Handles m_Grid.ColumnReordered
            m_Syncing = True
            Dim Shown As List(Of GridColumn) = Columns.OrderBy(Function(c) c.Column.DisplayIndex).ToList
            For i As Integer = 0 To Shown.Count - 1
                Columns.Move(Columns.IndexOf(Shown(i)), i)
            Next
            m_Syncing = False
        End Sub

        Private Sub m_Grid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles m_Grid.MouseDoubleClick
            Dim dep As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
            While TypeOf dep Is Visual AndAlso Not TypeOf dep Is DataGridCell
                dep = VisualTreeHelper.GetParent(dep)
            End While
            Dim cell As DataGridCell = TryCast(dep, DataGridCell)
            If cell Is Nothing Then Return
            RaiseEvent CellDoubleTapped(Me, New GridCellDoubleTappedEventArgs With {
                .RowColumnIndex = New RowColumnIndex(m_Grid.Items.IndexOf(cell.DataContext) + 1, m_Grid.Columns.IndexOf(cell.Column))})
        End Sub

        Private Sub m_Grid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles m_Grid.CellEditEnding
            If e.EditAction <> DataGridEditAction.Commit Then Return
            RaiseEvent CurrentCellValueChanged(Me, New CurrentCellValueChangedEventArgs With {
                .RowColumnIndex = New RowColumnIndex(m_Grid.Items.IndexOf(e.Row.Item) + 1, m_Grid.Columns.IndexOf(e.Column))})
        End Sub

#Region "Printing"

        ''' <summary>
        ''' Shows every row of the visible columns in a window whose Print button prints them.
        ''' </summary>
        Public Sub ShowPrintPreview()
            Dim btnPrint As New Button With {.Content = "Print", .Padding = New Thickness(12, 2, 12, 2), .HorizontalAlignment = HorizontalAlignment.Left}
            AddHandler btnPrint.Click, Sub() Print()
            Dim dp As New DockPanel
            DockPanel.SetDock(btnPrint, Dock.Top)
            dp.Children.Add(btnPrint)
            dp.Children.Add(New ScrollViewer With {.Content = PrintTable(), .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto})
            Dim win As New Window With {.Title = "Print preview", .Content = dp, .Width = 900, .Height = 650, .Owner = Window.GetWindow(Me)}
            win.ShowDialog()
        End Sub

        Private Function PrintTable() As FrameworkElement
            Dim table As New Controls.Grid
            Dim Shown As List(Of GridColumn) = Columns.Where(Function(c) Not c.IsHidden).ToList
            Dim Items As List(Of Object) = m_Grid.Items.Cast(Of Object).ToList
            For Each gc In Shown
                table.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Next
            For r As Integer = 0 To Items.Count
                table.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
                For c As Integer = 0 To Shown.Count - 1
                    Dim tb As New TextBlock With {.Margin = New Thickness(2, 1, 8, 1)}
                    If r = 0 Then
                        tb.Text = Shown(c).HeaderText
                        tb.FontWeight = FontWeights.Bold
                    Else
                        Dim pd As PropertyDescriptor = TypeDescriptor.GetProperties(Items(r - 1))(Shown(c).MappingName)
                        If pd IsNot Nothing Then tb.Text = Convert.ToString(pd.GetValue(Items(r - 1)))
                    End If
                    Controls.Grid.SetRow(tb, r)
                    Controls.Grid.SetColumn(tb, c)
                    table.Children.Add(tb)
                Next
            Next
            Return table
        End Function

        Private Sub Print()
            Dim dlg As New PrintDialog
            If dlg.ShowDialog <> True Then Return
            Dim table As FrameworkElement = PrintTable()
            table.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim Scale As Double = 1
            If PrintSettings.AllowColumnWidthFitToPrintPage Then Scale = dlg.PrintableAreaWidth / table.DesiredSize.Width
            If PrintSettings.PrintScaleOption = PrintScaleOptions.FitAllRowsonOnePage Then
                Scale = Math.Min(dlg.PrintableAreaWidth / table.DesiredSize.Width, dlg.PrintableAreaHeight / table.DesiredSize.Height)
            End If
            table.LayoutTransform = New ScaleTransform(Scale, Scale)
            table.Measure(New Size(dlg.PrintableAreaWidth, dlg.PrintableAreaHeight))
            table.Arrange(New Rect(table.DesiredSize))
            ' Unlike Syncfusion's printing, the whole table goes out as one visual on a single
            ' page, with nothing split across pages.
            dlg.PrintVisual(table, "Print")
        End Sub

#End Region

    End Class

End Namespace

Namespace Syncfusion.UI.Xaml.Grid.Utility
    Public Class GridIndexResolver
        ''' <summary>
        ''' Row 0 is the header row, so record i is row i + 1.
        ''' </summary>
        Public Shared Function ResolveToRecordIndex(DataGrid As SfDataGrid, RowIndex As Integer) As Integer
            ' Always subtracts one for the header row. Unlike Syncfusion's resolver, it takes no
            ' account of add-new, filter or unbound rows.
            Return RowIndex - 1
        End Function
    End Class
End Namespace

Namespace Syncfusion.UI.Xaml.ScrollAxis
    Public Structure RowColumnIndex
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColumnIndex As Integer

        Public Sub New(RowIndex As Integer, ColumnIndex As Integer)
            Me.RowIndex = RowIndex
            Me.ColumnIndex = ColumnIndex
        End Sub
    End Structure
End Namespace
