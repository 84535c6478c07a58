' Stand-in for the Syncfusion SfDataGrid (Syncfusion.SfGrid.WPF), built on the WPF DataGrid.
' Only the members that GenIO's XAML and code use are here.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

<Assembly: XmlnsDefinition("http://schemas.syncfusion.com/wpf", "Syncfusion.UI.Xaml.Grid")>

Namespace Syncfusion.UI.Xaml.Grid

    ''' <summary>A data grid whose columns are GridColumn objects with plain Double widths.</summary>
    Public Class SfDataGrid
        Inherits DataGrid

        Private ReadOnly _Columns As New ObservableCollection(Of GridColumn)

        Public Sub New()
            CanUserAddRows = False
            AddHandler _Columns.CollectionChanged, AddressOf ColumnsChanged
        End Sub

        Public Shadows ReadOnly Property Columns As ObservableCollection(Of GridColumn)
            Get
                Return _Columns
            End Get
        End Property

        Public Property AllowEditing As Boolean
            Get
                ' This reads True until set, because DataGrid.IsReadOnly starts False, whereas
                ' SfDataGrid starts with AllowEditing False.
                Return Not IsReadOnly
            End Get
            Set(value As Boolean)
                IsReadOnly = Not value
            End Set
        End Property

        ''' <summary>"Star" shares the width among the columns; anything else sizes them to their cells.</summary>
        Public Property ColumnSizer As String
            Get
                Return If(ColumnWidth.IsStar, "Star", "Auto")
            End Get
            Set(value As String)
                ' Any value other than "Star" gives Auto, and the getter then reads back "Auto".
                ' SfDataGrid instead takes an enum for ColumnSizer, with further modes such as
                ' SizeToHeader.
                ColumnWidth = If(value = "Star", New DataGridLength(1, DataGridLengthUnitType.Star), DataGridLength.Auto)
            End Set
        End Property

        Private Sub ColumnsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            MyBase.Columns.Clear()
            For Each c In _Columns
                MyBase.Columns.Add(c.Inner)
            Next
        End Sub
    End Class

    ''' <summary>A column bound to the property named by MappingName; a Width of 0 hides it.</summary>
    Public MustInherit Class GridColumn
        Private _Width As Double = Double.NaN

        Protected MustOverride Function CreateInner() As DataGridBoundColumn

        Private _Inner As DataGridBoundColumn
        Friend ReadOnly Property Inner As DataGridBoundColumn
            Get
                If _Inner Is Nothing Then _Inner = CreateInner()
                Return _Inner
            End Get
        End Property

        Public Property MappingName As String
            Get
                Return CType(Inner.Binding, Binding)?.Path.Path
            End Get
            Set(value As String)
                Inner.Binding = New Binding(value)
            End Set
        End Property

        Public Property HeaderText As String
            Get
                Return CStr(Inner.Header)
            End Get
            Set(value As String)
                Inner.Header = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return _Width
            End Get
            Set(value As Double)
                _Width = value
                If Double.IsNaN(value) Then
                    Inner.Width = DataGridLength.Auto
                Else
                    Inner.Width = value
                    Inner.Visibility = If(value > 0, Visibility.Visible, Visibility.Collapsed)
                End If
            End Set
        End Property

        Public Property MaximumWidth As Double
            Get
                Return Inner.MaxWidth
            End Get
            Set(value As Double)
                Inner.MaxWidth = value
            End Set
        End Property

        Public Property CellStyle As Style
            Get
                Return Inner.CellStyle
            End Get
            Set(value As Style)
                Inner.CellStyle = value
            End Set
        End Property
    End Class

    Public Class GridTextColumn
        Inherits GridColumn
        Protected Overrides Function CreateInner() As DataGridBoundColumn
            Return New DataGridTextColumn()
        End Function
    End Class

    Public Class GridCheckBoxColumn
        Inherits GridColumn
        Protected Overrides Function CreateInner() As DataGridBoundColumn
            Return New DataGridCheckBoxColumn()
        End Function
    End Class
End Namespace
