' Stand-in for the column types of the Syncfusion WPF data grid: each column is shown by a column
' of WPF's own DataGrid, bound to its MappingName. Only the members DoubleDips uses are here.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Syncfusion.UI.Xaml.Grid

    Public MustInherit Class GridColumn
        Friend ReadOnly Column As DataGridBoundColumn
        Private m_MappingName As String
        Private m_AllowEditing As Boolean?

        Protected Sub New(Column As DataGridBoundColumn)
            Me.Column = Column
        End Sub

        Public Property GridValidationMode As String

        Public Property MappingName As String
            Get
                Return m_MappingName
            End Get
            Set(value As String)
                m_MappingName = value
                Column.Binding = New Binding(value)
                If Column.Header Is Nothing Then Column.Header = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to MappingName.
        ''' </summary>
        Public Property HeaderText As String
            Get
                Return CStr(Column.Header)
            End Get
            Set(value As String)
                Column.Header = value
            End Set
        End Property

        Public Property IsHidden As Boolean
            Get
                Return Column.Visibility <> Visibility.Visible
            End Get
            Set(value As Boolean)
                Column.Visibility = If(value, Visibility.Collapsed, Visibility.Visible)
            End Set
        End Property

        ''' <summary>
        ''' Nothing leaves the column to the grid's AllowEditing.
        ''' </summary>
        Public Property AllowEditing As Boolean?
            Get
                Return m_AllowEditing
            End Get
            Set(value As Boolean?)
                m_AllowEditing = value
                Column.IsReadOnly = Not value.GetValueOrDefault
            End Set
        End Property
    End Class

    Public Class GridTextColumn
        Inherits GridColumn
        Public Sub New()
            MyBase.New(New DataGridTextColumn)
        End Sub
    End Class

    Public Class GridNumericColumn
        Inherits GridTextColumn
    End Class

    Public Class GridDateTimeColumn
        Inherits GridTextColumn
    End Class

    Public Class GridCheckBoxColumn
        Inherits GridColumn
        Public Sub New()
            MyBase.New(New DataGridCheckBoxColumn)
        End Sub
    End Class

    ''' <summary>
    ''' The grid's columns in their displayed left-to-right order, indexed by position or by
    ''' MappingName (Nothing when no column has that name).
    ''' </summary>
    Public Class GridColumns
        Inherits ObservableCollection(Of GridColumn)

        Default Public Overloads ReadOnly Property Item(MappingName As String) As GridColumn
            Get
                Return Me.FirstOrDefault(Function(c) c.MappingName = MappingName)
            End Get
        End Property
    End Class

End Namespace
