' Classes shaped like a JSON reply for a customer list. KlantenResponse2 holds _links and
' _embedded, Embedded holds the Klanten array, and each customer carries its own _links.self.href.
' Property names equal the JSON keys, so Newtonsoft.Json can bind them by name without attributes.
Imports RestSharp
Imports Newtonsoft.Json


Public Class Self
    Public Property href As String
End Class
Public Class Links   '_links
    Public Property self As Self
End Class
Public Class Klanten  ' klanten
    Public Property id As Integer
    Public Property geslacht As String
    Public Property initialen As String
    Public Property titel As String
    Public Property voornaam As String
    Public Property tussenvoegsel As String
    Public Property achternaam As String
    Public Property bsn As String
    Public Property nationaliteitId As Integer
    Public Property burgerlijkestaatId As Integer
    Public Property weergavenaam As String
    Public Property geboortedatum As DateTime
    Public Property pensioendatum As DateTime
    Public Property _links As Links    ' _links klanten
End Class
Public Class Embedded    ' _embedded
    Public Property klanten As Klanten()
End Class
Public Class KlantenResponse2
    Public Property _links As Links
    Public Property _embedded As Embedded
End Class
