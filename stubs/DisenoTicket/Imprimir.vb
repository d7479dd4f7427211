' Plain stand-in for the maker's ticket-printing library DisenoTicket: there is no ticket printer
' here, so the kitchen ticket it is given is written as text to the console.
Imports UtilidadesNet

Public Class Imprimir

    Public Sub New(cn As ConexionNet, idterminal As String, numDecimales As String)
    End Sub

    Public Sub imprimirEnvioCocina(numCaracteres As String, numVenta As String, numDecimales As String, nomDependiente As String, codTeclado As String,
                                   nomZona As String, codMesa As String, nomMesa As String, nomSalon As String, nomEmpleado As String)
        Console.WriteLine("COMANDA " & numVenta & " | " & nomSalon & " | Mesa " & codMesa & " " & nomMesa & " | Camarero " & nomEmpleado & " | " & nomDependiente & " (" & codTeclado & ") | " & nomZona)
    End Sub

End Class

Public Module Impresoras

    ' The printer of that name: here the name itself, as there is no printer to look up.
    Public Function obtenerImpresora(nombre As String, numCaracteres As String) As String
        Return nombre
    End Function

End Module
