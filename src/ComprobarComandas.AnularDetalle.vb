Imports UtilidadesNet

Public Class ComprobarComandas

    ''' <summary>
    ''' Cancels every line of the bill, or just one line when codigo is given, by queuing one
    ''' reversal record per matching line for a later sync.
    ''' </summary>
    Public Sub AnularDetalle_Factura_Temp(ByVal bd As ConexionNet, NumFactura As Long, Optional codigo As Long = -1, Optional codEmp As Long = -1, Optional linea As Integer = -1)
        Dim salir As String
        Dim sql As String = "select servido, relacionComanda, numComanda, fechahora, cantidad, cod, Codemp, comentarios, linea, precio, numfactura, impreso, camarero, mesa, descripcion, Identificador from facturasdetemp where numfactura =" & NumFactura
        ' codEmp and linea are used only together with codigo. With the default -1, no line filter
        ' is added.
        If codigo > -1 Then
            sql = sql & " and cod=" & codigo & " and Codemp=" & codEmp & " and linea=" & linea
        End If

        Dim dr As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        While dr.Read
            salir = "insert into DetallesComandasTablet set idComandaAndroid='" & TextoSql(dr("relacionComanda")) & "', "
            salir = salir & "idcomanda='" & dr("numComanda") & "', "
            salir = salir & "cod='" & dr("cod") & "', "
            salir = salir & "Codemp='" & dr("Codemp") & "', "
            salir = salir & "Cant='" & dr("cantidad") & "', "
            salir = salir & "Precio='" & dr("precio") & "', "
            salir = salir & "linea='" & dr("linea") & "', "
            salir = salir & "numfactura='" & dr("numfactura") & "', "
            salir = salir & "servido='" & IIf(dr("servido") = -1, -1, 0) & "', "
            salir = salir & "impreso='" & IIf(dr("impreso") = -1, -1, 0) & "', "
            salir = salir & "comentarios='" & IIf(IsDBNull(dr("comentarios")), "", TextoSql(dr("comentarios"))) & "', "
            salir = salir & "camarero='" & TextoSql(dr("camarero")) & "', "
            salir = salir & "mesa='" & TextoSql(dr("mesa")) & "', "
            salir = salir & "descripcion='" & TextoSql(dr("descripcion")) & "', "
            salir = salir & "TS='" & dr("fechahora") & "', "
            salir &= "Added='1', "
            salir = salir & "Fecha='" & Now.ToShortDateString() & "', "
            salir = salir & "Hora='" & Now.ToShortTimeString() & "', "
            salir = salir & "Identificador='" & TextoSql(dr("Identificador")) & "', "
            salir &= "Sincronizado='0'"

            ' Each row is only queued here with Sincronizado='0'. The sync step applies it later.
            bd.Insert_BD_Local("ScriptDatosPorSincronizar", "Script='" & TextoSql(salir) & "'", "", False, "")
        End While

        dr.Close()

    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal.
    ''' </summary>
    Private Shared Function TextoSql(valor As Object) As String
        Return Replace(Convert.ToString(valor), "'", "''")
    End Function

    Public Function AsignarDiaVenta(bd As ConexionNet, identificador As String) As Date

        Dim sql As String
        Dim HoraApertura As Integer = 4, HoraCerrada = 3
        Dim HoraActual As Integer
        Dim FechaAyer As Date = Now
        HoraActual = Now.Hour()
        sql = "select HoraFinJornada, horaapertura from configapptablet where Identificador like '" & Replace(identificador, "'", "''") & "'"
        Dim dr As DataTableReader = bd.ConsultaBD_DataTableReader(sql)
        If dr.Read Then
            ' Only the hour of the stored time is used. Minutes are ignored.
            If Not IsDBNull(dr("HoraFinJornada")) Then HoraApertura = CDate(dr("HoraFinJornada")).Hour
            If Not IsDBNull(dr("horaapertura")) Then HoraCerrada = CDate(dr("horaapertura")).Hour
        End If

        ' When the first hour is greater than the second, early-morning sales count for the
        ' previous day. With the defaults 4 and 3, a sale at 02:30 (hour 2 < 3) is dated
        ' yesterday.
        If HoraApertura > HoraCerrada Then
            If HoraActual < HoraCerrada Then FechaAyer = FechaAyer.AddDays(-1)
        End If
        ' The result keeps the current time of day. It is not truncated to midnight.
        Return FechaAyer
    End Function
End Class
