Namespace FFStukken
#Region "M_Producten"
''' <summary>
''' Field names mirror the JSON keys of the service's answers, where each list sits inside an
''' _embedded object; Producten holds the answer for a dossier's producten.
''' </summary>
Public Class Producten
    Public _embedded As EmbeddedProducten
End Class
Public Class EmbeddedProducten
    Public producten As List(Of Product)
End Class
Public Class Product
    Public id, offertenummer As String
End Class
#End Region
#Region "M_Stukken"
Public Class Rootobject
    Public _embedded As EmbeddedStukken
End Class
Public Class EmbeddedStukken
    Public stukken As List(Of Stuk)
End Class
Public Class Stuk
    Public _links As StukLinks
End Class
''' <summary>
''' Each href is a path on the same service: bestand leads to a Download record, whose download link
''' gives the file's bytes.
''' </summary>
Public Class StukLinks
    Public bestand, product As Link
End Class
Public Class Link
    Public href As String
End Class
#End Region
#Region "M_Download"
Public Class Download
    Public Naam As String
    Public _links As DownloadLinks
End Class
Public Class DownloadLinks
    Public download As Link
End Class
#End Region
End Namespace
