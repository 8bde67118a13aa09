''' <summary>
''' Module-level state visible program-wide: one shared session, fixed application identifiers and
''' alert-box colours.
''' </summary>
Module Variaveis
    Public mySession As cl_sessao

    Public Const sNomeAplicacao As String = "drameLor"
    Public Const iNumeroAplicacao As Integer = 13

    Public myboxAlertBackColor As Color = Color.FromArgb(0, 115, 198)
    Public myboxAlertForeColor As Color = Color.White


End Module
