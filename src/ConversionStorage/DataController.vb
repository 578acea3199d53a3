Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Namespace Global.ConversionStorage

    ''' <summary>
    ''' Stores and reads the conversion's domain objects in the destination database that
    ''' CreateConnectionString names. Each call opens its own connection.
    ''' </summary>
    Partial Public Class DataController

        Public Shared Sub CreateConnectionString(server As String, database As String)
            Throw New NotImplementedException()
        End Sub

        Public Class ConversionLogProvider
            Public Shared Sub StoreConversionLogs(logs As List(Of ConversionLog))
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class ConversionKeyProvider
            Public Shared Sub StoreConversionKey(key As ConversionKey)
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class Instruments
            Public Shared Sub StoreInstrument(instrument As Instrument)
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class Subdivisions
            Public Shared Sub StoreSubdivision(subdivision As Subdivision)
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class Cities
            Public Shared Sub StoreCity(city As City)
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class Documents
            Public Shared Function GetDocument(docNumber As String, deptID As Integer) As Document
                Throw New NotImplementedException()
            End Function

            Public Shared Sub UpdateDocument(document As Document)
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class DocumentInstruments
            Public Shared Function GetDocInstrument(id As Integer) As DocumentInstrument
                Throw New NotImplementedException()
            End Function

            Public Shared Sub UpdateDocumentInstrument(docInstrument As DocumentInstrument)
                Throw New NotImplementedException()
            End Sub

            Public Shared Sub StoreDocumentInstrument(docInstrument As DocumentInstrument)
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class Receipt
            Public Shared Sub StoreReceipt(receipt As Domain.Receipt)
                Throw New NotImplementedException()
            End Sub
        End Class
    End Class
End Namespace
