Imports System.Data.SqlClient
Imports System.Reflection
Imports ConversionStorage.Domain

Namespace Global.ConversionStorage

    ''' <summary>
    ''' Stores and reads the conversion's domain objects in the destination database that
    ''' CreateConnectionString names. Each call opens its own connection. A domain class's property
    ''' names are the column names of its table.
    ''' </summary>
    Partial Public Class DataController

        Private Shared connectionString As String

        Public Shared Sub CreateConnectionString(server As String, database As String)
            connectionString = "Data Source=" & server & ";Initial Catalog=" & database & ";Integrated Security=SSPI;"
        End Sub

        Private Shared Function Open() As SqlConnection
            Dim con As New SqlConnection(connectionString)
            con.Open()
            Return con
        End Function

        ''' <summary>The public read/write properties of an item: its table's columns.</summary>
        Private Shared Function Columns(item As Object) As PropertyInfo()
            Return item.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.CanWrite).ToArray()
        End Function

        Private Shared Function Execute(con As SqlConnection, sql As String, item As Object, props As IEnumerable(Of PropertyInfo)) As Integer
            Using cmd = GlobalMethods.Command(con, sql, props.SelectMany(Function(p) New Object() {"@" & p.Name, p.GetValue(item)}).ToArray())
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Inserts the item's public properties except ID (an identity) into table, Nothing as NULL;
        ''' on con when given, else on a connection of its own. Returns the rows inserted.
        ''' </summary>
        Public Shared Function Insert(table As String, item As Object, Optional con As SqlConnection = Nothing) As Integer
            Dim props = Columns(item).Where(Function(p) p.Name <> "ID").ToList()
            Dim sql = "INSERT INTO " & table & " (" & String.Join(", ", props.Select(Function(p) "[" & p.Name & "]")) &
                      ") VALUES (" & String.Join(", ", props.Select(Function(p) "@" & p.Name)) & ")"
            If con IsNot Nothing Then Return Execute(con, sql, item, props)
            Using own = Open()
                Return Execute(own, sql, item, props)
            End Using
        End Function

        ''' <summary>Writes every other public property of the item into its row WHERE ID = @ID.</summary>
        Public Shared Sub Update(table As String, item As Object)
            Dim props = Columns(item)
            Dim sql = "UPDATE " & table & " SET " & String.Join(", ", props.Where(Function(p) p.Name <> "ID").Select(Function(p) "[" & p.Name & "] = @" & p.Name)) & " WHERE ID = @ID"
            Using con = Open()
                Execute(con, sql, item, props)
            End Using
        End Sub

        ''' <summary>The first row of the query as a T (Nothing when none); columns fill same-named properties.</summary>
        Private Shared Function ReadOne(Of T As New)(sql As String, ParamArray nameValues As Object()) As T
            Using con = Open(), cmd = GlobalMethods.Command(con, sql, nameValues), reader = cmd.ExecuteReader()
                If Not reader.Read() Then Return Nothing
                Dim item As New T
                For Each p In Columns(item)
                    Dim value = reader(reader.GetOrdinal(p.Name))
                    If Not IsDBNull(value) Then p.SetValue(item, System.Convert.ChangeType(value, If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)))
                Next
                Return item
            End Using
        End Function

        Public Class ConversionLogProvider
            ''' <summary>Stores each log as a ConversionLog row stamped with the time now.</summary>
            Public Shared Sub StoreConversionLogs(logs As List(Of ConversionLog))
                Using con = Open()
                    For Each log In logs
                        log.EventTime = Now
                        Insert("ConversionLog", log, con)
                    Next
                End Using
            End Sub
        End Class

        Public Class ConversionKeyProvider
            Public Shared Sub StoreConversionKey(key As ConversionKey)
                Insert("ConversionKey", key)
            End Sub
        End Class

        Public Class Instruments
            Public Shared Sub StoreInstrument(instrument As Instrument)
                Insert("Instruments", instrument)
            End Sub
        End Class

        Public Class Subdivisions
            Public Shared Sub StoreSubdivision(subdivision As Subdivision)
                Insert("Subdivisions", subdivision)
            End Sub
        End Class

        Public Class Cities
            Public Shared Sub StoreCity(city As City)
                Insert("Cities", city)
            End Sub
        End Class

        Public Class Documents
            Public Shared Function GetDocument(docNumber As String, deptID As Integer) As Document
                Return ReadOne(Of Document)("SELECT TOP 1 * FROM Documents WHERE DocNumber = @DocNumber AND DepartmentID = @DeptID ORDER BY ID", "@DocNumber", docNumber, "@DeptID", deptID)
            End Function

            Public Shared Sub UpdateDocument(document As Document)
                Update("Documents", document)
            End Sub
        End Class

        Public Class DocumentInstruments
            Public Shared Function GetDocInstrument(id As Integer) As DocumentInstrument
                Return ReadOne(Of DocumentInstrument)("SELECT * FROM DocumentInstruments WHERE ID = @ID", "@ID", id)
            End Function

            Public Shared Sub UpdateDocumentInstrument(docInstrument As DocumentInstrument)
                Update("DocumentInstruments", docInstrument)
            End Sub

            Public Shared Sub StoreDocumentInstrument(docInstrument As DocumentInstrument)
                Insert("DocumentInstruments", docInstrument)
            End Sub
        End Class

        Public Class Receipt
            Public Shared Sub StoreReceipt(receipt As Domain.Receipt)
                Insert("Receipts", receipt)
            End Sub
        End Class
    End Class
End Namespace
