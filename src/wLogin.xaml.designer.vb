Option Strict On
Option Explicit On


'''<summary>
'''wLogin
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class wLogin
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    '''<summary>
    '''Camp Label1.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label1 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp Label2.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents Label2 As Global.System.Windows.Controls.Label

    '''<summary>
    '''Camp TextBoxCodiUsuari.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents TextBoxCodiUsuari As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Camp PasswordBox.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents PasswordBox As Global.System.Windows.Controls.PasswordBox

    '''<summary>
    '''Camp ButtonAceptar.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents ButtonAceptar As Global.System.Windows.Controls.Button

    '''<summary>
    '''Camp ButtonCancelar.
    '''</summary>
    '''<remarks>
    '''Auto-generat
    '''</remarks>
    Friend WithEvents ButtonCancelar As Global.System.Windows.Controls.Button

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
        Dim resourceLocater As System.Uri = New System.Uri("/FensaDex;component/wlogin.xaml",System.UriKind.Relative)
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
            Me.Label1 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 2) Then
            Me.Label2 = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 3) Then
            Me.TextBoxCodiUsuari = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.PasswordBox = CType(target,System.Windows.Controls.PasswordBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.ButtonAceptar = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 6) Then
            Me.ButtonCancelar = CType(target,System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
