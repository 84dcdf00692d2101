Partial Public Class Base_station_frm
    ' Scheme (https or http) on which the SmartNet X-POS host answered; set by Leica.Program.
    Public Shared htp As String = "https"
    Private ReadOnly _corsCache As New CorsService()
    Private _corsService As CorsService
    Private _corsLoadedFor As DateTime
    Private _corsLoading As Boolean
End Class
