''' <summary>
''' Text helpers of the printed layouts.
''' </summary>
Public Module mod_formato
    ''' <summary>
    ''' texto cut or padded with spaces to ancho characters, aligned left, centred or right.
    ''' </summary>
    Public Function FormacionSrting(ByVal alineacion As Controles.Enumerados.AlinacionTMU, ByVal texto As String, ByVal ancho As Integer) As String
        If texto.Length >= ancho Then Return texto.Substring(0, ancho)
        Select Case alineacion
            Case Controles.Enumerados.AlinacionTMU.Centrado
                Return texto.PadLeft((ancho + texto.Length) \ 2).PadRight(ancho)
            Case Controles.Enumerados.AlinacionTMU.Derecha
                Return texto.PadLeft(ancho)
            Case Else
                Return texto.PadRight(ancho)
        End Select
    End Function
End Module
