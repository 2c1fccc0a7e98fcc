Option Strict On
Option Explicit On


'''<summary>
'''wInforme
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class wInforme
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    '''<summary>
    '''Camp DockPanel1.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents DockPanel1 As Global.System.Windows.Controls.DockPanel

    '''<summary>
    '''Camp RadToolBar1.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents RadToolBar1 As Global.Telerik.Windows.Controls.RadToolBar

    '''<summary>
    '''Camp MenuItemGuardar.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents MenuItemGuardar As Global.Telerik.Windows.Controls.RadMenuItem

    '''<summary>
    '''Camp Grid1.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Grid1 As Global.System.Windows.Controls.Grid

    '''<summary>
    '''Camp TabControl1.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TabControl1 As Global.System.Windows.Controls.TabControl

    '''<summary>
    '''Camp TabItemInici.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TabItemInici As Global.System.Windows.Controls.TabItem

    '''<summary>
    '''Camp Label2.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label2 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label4.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label4 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label5.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label5 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label6.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label6 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp TextBoxAntecedents.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxAntecedents As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TextBoxAlergies.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxAlergies As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TextBoxMalaltiaActual.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxMalaltiaActual As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TextBoxMedicacioActual.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxMedicacioActual As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TabItemProves.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TabItemProves As Global.System.Windows.Controls.TabItem

    '''<summary>
    '''Camp Label9.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label9 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label10.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label10 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label11.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label11 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label12.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label12 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp TextBoxExploracio.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxExploracio As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TextBoxEvolucio.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxEvolucio As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TextBoxRadiologia.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxRadiologia As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TextBoxAnalitica.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxAnalitica As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TabItemAlta.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TabItemAlta As Global.System.Windows.Controls.TabItem

    '''<summary>
    '''Camp Label3.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label3 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp ComboBoxDestiAlta.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents ComboBoxDestiAlta As Global.System.Windows.Controls.ComboBox

    '''<summary>
    '''Camp Label1.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label1 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp DatePickerDataFi.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents DatePickerDataFi As Global.Telerik.Windows.Controls.RadDatePicker

    '''<summary>
    '''Camp Label8.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label8 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label82.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label82 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp TextBoxRecomanacions.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxRecomanacions As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp TextBoxTractaments.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxTractaments As Global.System.Windows.Controls.TextBox

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/FensaDex;component/winforme.xaml",System.UriKind.Relative)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.DockPanel1 = CType(target,System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 2) Then
            Me.RadToolBar1 = CType(target,Global.Telerik.Windows.Controls.RadToolBar)
            Return
        End If
        If (connectionId = 3) Then
            Me.MenuItemGuardar = CType(target,Global.Telerik.Windows.Controls.RadMenuItem)
            Return
        End If
        If (connectionId = 4) Then
            Me.Grid1 = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 5) Then
            Me.TabControl1 = CType(target,System.Windows.Controls.TabControl)
            Return
        End If
        If (connectionId = 6) Then
            Me.TabItemInici = CType(target,System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 7) Then
            Me.Label2 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 8) Then
            Me.Label4 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 9) Then
            Me.Label5 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 10) Then
            Me.Label6 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 11) Then
            Me.TextBoxAntecedents = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.TextBoxAlergies = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.TextBoxMalaltiaActual = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.TextBoxMedicacioActual = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.TabItemProves = CType(target,System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 16) Then
            Me.Label9 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 17) Then
            Me.Label10 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 18) Then
            Me.Label11 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 19) Then
            Me.Label12 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 20) Then
            Me.TextBoxExploracio = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 21) Then
            Me.TextBoxEvolucio = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 22) Then
            Me.TextBoxRadiologia = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 23) Then
            Me.TextBoxAnalitica = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 24) Then
            Me.TabItemAlta = CType(target,System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 25) Then
            Me.Label3 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 26) Then
            Me.ComboBoxDestiAlta = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 27) Then
            Me.Label1 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 28) Then
            Me.DatePickerDataFi = CType(target,Global.Telerik.Windows.Controls.RadDatePicker)
            Return
        End If
        If (connectionId = 29) Then
            Me.Label8 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 30) Then
            Me.Label82 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 31) Then
            Me.TextBoxRecomanacions = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 32) Then
            Me.TextBoxTractaments = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
