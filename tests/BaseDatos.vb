Imports System.Globalization
Imports System.IO

' Tests share the console and the culture, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module BaseDatos

    ''' <summary>
    ''' A new database in memory made from src/schema.sql, with the invariant culture set.
    ''' </summary>
    Function NuevaBaseDatos() As ConexionNet
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Dim cn As New ConexionNet("Data Source=:memory:")
        cn.GrabacionBD(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        Return cn
    End Function

    ''' <summary>
    ''' The first value of the first row of a query, or Nothing when it yields no row.
    ''' </summary>
    Function Valor(cn As ConexionNet, sql As String) As Object
        Dim dr = cn.ConsultaBD_DataTableReader(sql)
        Return If(dr.Read(), dr(0), Nothing)
    End Function

    ''' <summary>
    ''' What an action writes to the console, where the ticket stand-in prints.
    ''' </summary>
    Function Consola(accion As Action) As String
        Dim anterior = Console.Out
        Dim salida As New StringWriter
        Console.SetOut(salida)
        Try
            accion()
        Finally
            Console.SetOut(anterior)
        End Try
        Return salida.ToString()
    End Function

End Module
