' Stand-in for the DevExpress WPF grid (DevExpress.Xpf.Grid), which is not served here: only the
' types and members that MainWindow.xaml and its code use, declared under the grid's XAML
' namespace so that the view compiles unchanged against the real grid. A plain list view shows
' the columns, and each templated cell gets an EditGridCellData as its DataContext.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid")>

Namespace DevExpress.Xpf.Grid

  Public Class GridControl
    Inherits ListView

    Public ReadOnly Property Columns As New List(Of GridColumn)

    Protected Overrides Sub OnInitialized(e As EventArgs)
      MyBase.OnInitialized(e)
      Dim oView As New GridView
      For Each oColumn As GridColumn In Columns
        Dim oViewColumn As New GridViewColumn With {.Header = oColumn.Header}
        If oColumn.CellTemplate Is Nothing Then
          oViewColumn.DisplayMemberBinding = New Binding(oColumn.FieldName)
        Else
          Dim oCell As New FrameworkElementFactory(GetType(ContentPresenter))
          oCell.SetBinding(ContentPresenter.ContentProperty, New Binding With {.Converter = New CellDataConverter})
          oCell.SetValue(ContentPresenter.ContentTemplateProperty, oColumn.CellTemplate)
          oViewColumn.CellTemplate = New DataTemplate With {.VisualTree = oCell}
        End If
        oView.Columns.Add(oViewColumn)
      Next
      View = oView
    End Sub

    ''' <summary>
    ''' Wraps a row's item as the data of its cell.
    ''' </summary>
    Private Class CellDataConverter
      Implements IValueConverter

      Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return New EditGridCellData With {.RowData = New RowData With {.Row = value}}
      End Function

      Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
      End Function
    End Class
  End Class

  Public Class GridColumn
    Public Property FieldName As String
    Public Property Header As Object
    Public Property CellTemplate As DataTemplate
  End Class

  Public Class EditGridCellData
    Public Property RowData As RowData
  End Class

  Public Class RowData
    Public Property Row As Object
  End Class

End Namespace
