' Turns invoice detail rows from facturasdetemp into insert statements for DetallesComandasTablet
' and queues each statement as text in ScriptDatosPorSincronizar, without running it. It also
' works out a sales date from the closing and opening hours configured for an identifier. Both
' methods use the ConexionNet they are given and share no state.
Imports UtilidadesNet

Public Class ComprobarComandas

    Public Sub AnularDetalle_Factura_Temp(ByVal bd As ConexionNet, NumFactura As Long, Optional codigo As Long = -1, Optional codEmp As Long = -1, Optional linea As Integer = -1)
        Dim script As String
        Dim sql As String = "select servido, relacionComanda, numComanda, fechahora, cantidad, cod, Codemp, comentarios, linea, precio, numfactura, impreso, camarero, mesa, descripcion, Identificador from facturasdetemp where numfactura =" & NumFactura
        ' When codigo is given, codEmp and linea are filtered too, so leaving them at -1 matches
        ' only rows stored with -1.
        If codigo > -1 Then
            sql = sql & " and cod=" & codigo & " and Codemp=" & codEmp & " and linea=" & linea
        End If

        Dim dr As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        While dr.Read
            script = "insert into DetallesComandasTablet set idComandaAndroid='" & TextoConsulta(dr("relacionComanda")) & "', "
            script = script & "idcomanda='" & dr("numComanda") & "', "
            script = script & "cod='" & dr("cod") & "', "
            script = script & "Codemp='" & dr("Codemp") & "', "
            script = script & "Cant='" & dr("cantidad") & "', "
            script = script & "Precio='" & dr("precio") & "', "
            script = script & "linea='" & dr("linea") & "', "
            script = script & "numfactura='" & dr("numfactura") & "', "
            ' Any value other than -1 is written as 0, for both servido and impreso.
            script = script & "servido='" & IIf(dr("servido") = -1, -1, 0) & "', "
            script = script & "impreso='" & IIf(dr("impreso") = -1, -1, 0) & "', "
            ' A null comment becomes empty text; the other text columns go to TextoConsulta
            ' unchanged.
            script = script & "comentarios='" & IIf(IsDBNull(dr("comentarios")), "", TextoConsulta(dr("comentarios"))) & "', "
            script = script & "camarero='" & TextoConsulta(dr("camarero")) & "', "
            script = script & "mesa='" & TextoConsulta(dr("mesa")) & "', "
            script = script & "descripcion='" & TextoConsulta(dr("descripcion")) & "', "
            script = script & "TS='" & dr("fechahora") & "', "
            script &= "Added='1', "
            script = script & "Fecha='" & Now.ToShortDateString() & "', "
            script = script & "Hora='" & Now.ToShortTimeString() & "', "
            script = script & "Identificador='" & TextoConsulta(dr("Identificador")) & "', "
            script &= "Sincronizado='0'"

            ' The whole statement is escaped once more so it fits inside the quoted Script value,
            ' which adds one row per detail line.
            bd.Insert_BD_Local("ScriptDatosPorSincronizar", "Script='" & TextoConsulta(script) & "'", "", False, "")
        End While

        dr.Close()

    End Sub

    Public Function AsignarDiaVenta(bd As ConexionNet, identificador As String) As Date

        Dim sql As String
        ' These defaults apply when no config row exists or a column is null.
        Dim HoraFinJornada As Integer = 4, HoraApertura = 3
        Dim HoraActual As Integer
        Dim DiaVenta As Date = Now
        HoraActual = Now.Hour()
        sql = "select HoraFinJornada, horaapertura from configapptablet where Identificador like '" & Replace(identificador, "'", "''") & "'"
        Dim dr As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        ' Only the first matching config row is read, and only the hour of each stored time is
        ' used.
        If dr.Read Then
            If Not IsDBNull(dr("HoraFinJornada")) Then HoraFinJornada = CDate(dr("HoraFinJornada")).Hour
            If Not IsDBNull(dr("horaapertura")) Then HoraApertura = CDate(dr("horaapertura")).Hour
        End If

        ' With closing hour 4 and opening hour 3, a call at 02:30 gives yesterday's date, and any
        ' call from 03:00 gives today; if closing is not after opening, the date never shifts.
        If HoraFinJornada > HoraApertura Then
            If HoraActual < HoraApertura Then DiaVenta = DiaVenta.AddDays(-1)
        End If
        ' The current time of day is kept; only the day may move back.
        Return DiaVenta
    End Function
End Class
