' STAND-IN for Telerik UI for WPF, which no package registry serves. It holds only the controls and
' members that FensaDex's XAML and code use, each built on the nearest plain WPF control so that it
' does the real work. It is not Telerik's code.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>

Namespace Telerik.Windows

    Public Class RadRoutedEventArgs
        Inherits RoutedEventArgs
        Public Sub New(ByVal SelEvent As RoutedEvent, ByVal SelSource As Object)
            MyBase.New(SelEvent, SelSource)
        End Sub
    End Class

End Namespace

Namespace Telerik.Windows.Controls

    ''' <summary>
    ''' Ribbon: its tabs are the TabControl's Items, SelectedTab the one shown.
    ''' </summary>
    Public Class RadRibbonBar
        Inherits TabControl
        Public Property SelectedTab As RadRibbonTab
            Get
                Return CType(SelectedItem, RadRibbonTab)
            End Get
            Set(ByVal value As RadRibbonTab)
                SelectedItem = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A ribbon tab shows its groups side by side.
    ''' </summary>
    <ContentProperty("Groups")>
    Public Class RadRibbonTab
        Inherits TabItem
        Private ReadOnly _Panel As New StackPanel With {.Orientation = Orientation.Horizontal}
        Public Sub New()
            Content = _Panel
        End Sub
        Public ReadOnly Property Groups As UIElementCollection
            Get
                Return _Panel.Children
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A titled group of ribbon buttons, side by side.
    ''' </summary>
    <ContentProperty("Items")>
    Public Class RadRibbonGroup
        Inherits GroupBox
        Private ReadOnly _Panel As New StackPanel With {.Orientation = Orientation.Horizontal}
        Public Sub New()
            Content = _Panel
        End Sub
        Public ReadOnly Property Items As UIElementCollection
            Get
                Return _Panel.Children
            End Get
        End Property
    End Class

    Public Enum ButtonSize
        Small
        Medium
        Large
    End Enum

    ''' <summary>
    ''' A button that shows its image over its text.
    ''' </summary>
    Public Class RadRibbonButton
        Inherits Button
        Private ReadOnly _Imatge As New Image With {.Width = 32, .Height = 32}
        Private ReadOnly _Text As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center}
        Public Sub New()
            Dim panel As New StackPanel
            panel.Children.Add(_Imatge)
            panel.Children.Add(_Text)
            Content = panel
        End Sub
        Public Property Text As String
            Get
                Return _Text.Text
            End Get
            Set(ByVal value As String)
                _Text.Text = value
            End Set
        End Property
        ''' <summary>
        ''' Size is only stored and never read, so every button shows LargeImage at 32 by 32 above
        ''' its text, whereas Telerik's RadRibbonButton picks its layout and image by Size.
        ''' </summary>
        Public Property Size As ButtonSize
        Public Property LargeImage As ImageSource
            Get
                Return _Imatge.Source
            End Get
            Set(ByVal value As ImageSource)
                _Imatge.Source = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A grid column as the windows size and hide it.
    ''' </summary>
    Public Class GridViewColumn
        Private ReadOnly _Columna As DataGridColumn
        Public Sub New(ByVal SelColumna As DataGridColumn)
            _Columna = SelColumna
        End Sub
        Public Property IsVisible As Boolean
            Get
                Return _Columna.Visibility = Visibility.Visible
            End Get
            Set(ByVal value As Boolean)
                _Columna.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            End Set
        End Property
        Public Property Width As Double
            Get
                Return _Columna.ActualWidth
            End Get
            Set(ByVal value As Double)
                _Columna.Width = New DataGridLength(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A grid with one column per field of its rows, made as soon as ItemsSource is set.
    ''' </summary>
    Public Class RadGridView
        Inherits DataGrid
        Private ReadOnly _Columns As New List(Of GridViewColumn)
        Public Sub New()
            AutoGenerateColumns = False
        End Sub
        Public Shadows ReadOnly Property Columns As List(Of GridViewColumn)
            Get
                Return _Columns
            End Get
        End Property
        Protected Overrides Sub OnItemsSourceChanged(ByVal oldValue As IEnumerable, ByVal newValue As IEnumerable)
            MyBase.OnItemsSourceChanged(oldValue, newValue)
            MyBase.Columns.Clear()
            _Columns.Clear()
            ' Only a source that implements ITypedList, such as a DataView, gets columns in this
            ' stub, one text column per property; a plain list of objects gets none, whereas
            ' Telerik's RadGridView generates columns from the items' properties.
            Dim llista = TryCast(newValue, ITypedList)
            If llista Is Nothing Then Exit Sub
            For Each camp As PropertyDescriptor In llista.GetItemProperties(Nothing)
                Dim columna As New DataGridTextColumn With {.Header = camp.Name, .Binding = New Binding(camp.Name)}
                MyBase.Columns.Add(columna)
                _Columns.Add(New GridViewColumn(columna))
            Next
        End Sub
    End Class

    Public Enum FluidContentOrientation
        Horizontal
        Vertical
        VerticalIfPossible
    End Enum

    Public Enum FluidResizeMode
        None
        Grow
    End Enum

    Public Class RadFluidContentControl
        Inherits ContentControl
        Public Property ContentOrientation As FluidContentOrientation
        Public Property ResizeMode As FluidResizeMode
    End Class

    Public Class RadToolBar
        Inherits ToolBar
    End Class

    ''' <summary>
    ''' A menu item whose Click carries RadRoutedEventArgs.
    ''' </summary>
    Public Class RadMenuItem
        Inherits MenuItem
        Public Shadows Event Click(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            RaiseEvent Click(Me, New Telerik.Windows.RadRoutedEventArgs(MenuItem.ClickEvent, Me))
        End Sub
    End Class

    ''' <summary>
    ''' A date picker whose SelectedValue is its SelectedDate.
    ''' </summary>
    Public Class RadDatePicker
        Inherits DatePicker
        Public Property SelectedValue As Date?
            Get
                Return SelectedDate
            End Get
            Set(ByVal value As Date?)
                SelectedDate = value
            End Set
        End Property
    End Class

    Public Class ChartLegend
        Public Property Header As String
        Public Property UseAutoGeneratedItems As Boolean
    End Class

    Public Class ChartAxis
        Public Property Title As String
        Public Property LayoutMode As Charting.AxisLayoutMode
    End Class

    Public Class ChartArea
        Public ReadOnly Property AxisX As New ChartAxis
        Public ReadOnly Property AxisY As New ChartAxis
        Public ReadOnly Property DataSeries As New ObservableCollection(Of Charting.DataSeries)
    End Class

    Public Class ChartView
        Public ReadOnly Property ChartLegend As New ChartLegend
        Public ReadOnly Property ChartArea As New ChartArea
    End Class

    ''' <summary>
    ''' Draws each series' points as bars, one slot per X value, with the legend's labels.
    ''' </summary>
    Public Class RadChart
        Inherits FrameworkElement
        Public ReadOnly Property DefaultView As New ChartView
        Private Shared ReadOnly Colors As Brush() = {Brushes.SteelBlue, Brushes.IndianRed, Brushes.SeaGreen, Brushes.DarkOrange, Brushes.MediumPurple, Brushes.Goldenrod}

        Public Sub New()
            AddHandler DefaultView.ChartArea.DataSeries.CollectionChanged, Sub() InvalidateVisual()
        End Sub

        Private Function Text(ByVal SelText As String) As FormattedText
            Return New FormattedText(If(SelText, ""), CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), 11, Brushes.Black, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        End Function

        Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
            Dim area = DefaultView.ChartArea
            Dim series = area.DataSeries
            Dim left As Double = 40, top As Double = 24, width = ActualWidth - 50, height = ActualHeight - 54
            If width <= 0 OrElse height <= 0 Then Exit Sub
            dc.DrawText(Text(area.AxisY.Title), New Point(2, 2))
            dc.DrawText(Text(area.AxisX.Title), New Point(left + width / 2, top + height + 16))
            Dim pen As New Pen(Brushes.Gray, 1)
            dc.DrawLine(pen, New Point(left, top), New Point(left, top + height))
            dc.DrawLine(pen, New Point(left, top + height), New Point(left + width, top + height))
            Dim maxX = series.SelectMany(Function(s) s).Select(Function(p) p.XValue).DefaultIfEmpty(1).Max()
            Dim maxY = series.SelectMany(Function(s) s).Select(Function(p) p.YValue).DefaultIfEmpty(1).Max()
            If maxX < 1 Then maxX = 1
            If maxY <= 0 Then maxY = 1
            dc.DrawText(Text(maxY.ToString(CultureInfo.CurrentCulture)), New Point(2, top))
            Dim slot = width / maxX, bar = slot * 0.8 / Math.Max(series.Count, 1)
            For i = 0 To series.Count - 1
                Dim color = Colors(i Mod Colors.Length)
                For Each punt In series(i)
                    Dim h = height * Math.Max(punt.YValue, 0) / maxY
                    Dim x = left + (punt.XValue - 1) * slot + slot * 0.1 + i * bar
                    dc.DrawRectangle(color, Nothing, New Rect(x, top + height - h, bar, h))
                Next
                ' The legend lists each series' label beside its colour.
                Dim lx = left + i * 70
                dc.DrawRectangle(color, Nothing, New Rect(lx, top + height + 34, 10, 10))
                dc.DrawText(Text(series(i).LegendLabel), New Point(lx + 14, top + height + 30))
            Next
            dc.DrawText(Text(DefaultView.ChartLegend.Header), New Point(left, 2))
        End Sub
    End Class

End Namespace

Namespace Telerik.Windows.Controls.Charting

    Public Enum AxisLayoutMode
        Normal
        Between
    End Enum

    Public MustInherit Class SeriesDefinition
    End Class

    Public Class BarSeriesDefinition
        Inherits SeriesDefinition
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValue As Double
        Public Sub New(ByVal SelXValue As Double, ByVal SelYValue As Double)
            XValue = SelXValue
            YValue = SelYValue
        End Sub
    End Class

    Public Class DataSeries
        Inherits ObservableCollection(Of DataPoint)
        ''' <summary>
        ''' Definition is never read, so RadChart draws every series as bars, whereas Telerik's
        ''' chart draws each series in the type that its definition names.
        ''' </summary>
        Public Property Definition As SeriesDefinition
        Public Property LegendLabel As String
    End Class

End Namespace
