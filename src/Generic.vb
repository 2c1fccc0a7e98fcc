''' <summary>
''' Program-wide shared fields for the active patient, user and visit.
''' </summary>
Module Generic
    Public IdPacientActiu As String
    Public UsuariActiu As Usuari = New Usuari("", "", "", "", 0, "")
    Public IdUrgenciaActiva As String


End Module
