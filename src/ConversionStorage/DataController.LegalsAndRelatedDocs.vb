' Two nested store classes each add one row, to Legals or RelatedDocuments, through the shared
' Insert, which leaves out the ID property and opens its own connection.
Imports ConversionStorage.Domain

Namespace Global.ConversionStorage

    Partial Public Class DataController

        Public Class Legals
            ''' <summary>Stores one Legals row.</summary>
            Public Shared Sub StoreLegal(legal As Legal)
                Insert("Legals", legal)
            End Sub
        End Class

        Public Class RelatedDocs
            ''' <summary>Stores one RelatedDocuments row.</summary>
            Public Shared Sub StoreRelatedDoc(relatedDoc As RelatedDocument)
                Insert("RelatedDocuments", relatedDoc)
            End Sub
        End Class
    End Class
End Namespace
