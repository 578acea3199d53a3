Imports ConversionStorage.Domain

Namespace Global.ConversionStorage

    Partial Public Class DataController

        Public Class Legals
            Public Shared Sub StoreLegal(legal As Legal)
                Throw New NotImplementedException()
            End Sub
        End Class

        Public Class RelatedDocs
            Public Shared Sub StoreRelatedDoc(relatedDoc As RelatedDocument)
                Throw New NotImplementedException()
            End Sub
        End Class
    End Class
End Namespace
