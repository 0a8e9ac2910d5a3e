Namespace Galrelor
#Region "M_Klantdossier"
''' <summary>
''' Filled by Newtonsoft from the token reply, matching fields by name; FaFoClient reads only
''' access_token.
''' </summary>
Public Class AccessTokenResponse
    Public access_token, expires_in, token_type, scope, refresh_token As String
End Class
''' <summary>
''' Mirrors a reply that nests its list under "_embedded"; a reply without that object leaves it
''' Nothing, which Main checks first.
''' </summary>
Public Class KlantDossiersResponse
    Public _embedded As Root
    ''' <summary>
    ''' Throws a NullReferenceException when _embedded is Nothing.
    ''' </summary>
    Function GetKlantDossiers() As List(Of KlantDossier)
        Return _embedded.klantdossiers
    End Function
End Class
Public Class Root
    Public klantdossiers As List(Of KlantDossier)
End Class
''' <summary>
''' id is an Integer here, while Main stores it in a Long and passes it on as text.
''' </summary>
Public Class KlantDossier
    Public aanmaakdatum, dossiertype As String
    Public id As Integer
    Public omschrijving, relatienummer As String
End Class
#End Region
#Region "M_Particulier"
''' <summary>
''' Same wrapper pattern as KlantDossiersResponse, with the list named particulier; GetKlanten also
''' needs _embedded to be set.
''' </summary>
Public Class KlantenResponse
    Public _embedded As Root2
    Function GetKlanten() As List(Of klant)
        Return _embedded.particulier
    End Function
End Class
Public Class Root2
    Public particulier As List(Of klant)
End Class
Public Class klant
    Public id As Integer
    Public achternaam As String
    Public geboortedatum As Date
End Class
#End Region
#Region "M_Adressen"
''' <summary>
''' Same wrapper pattern, where each address carries only its id.
''' </summary>
Public Class AdressenResponse
    Public _embedded As Root3
    Function GetAdressen() As List(Of adres)
        Return _embedded.adressen
    End Function
End Class
Public Class Root3
    Public adressen As List(Of adres)
End Class
Public Class adres
    Public id As Integer
End Class
#End Region
Public Class Gespreksverslag
    Public type As String
    Public naam As String
End Class
End Namespace
Namespace FF

#Region "Errors"
Public Class Adres
    Public postcode, nummer, toevoeging, straat, plaatsnaam, gemeente, provincie, land, categorie, type As String
End Class
Public Class AdresBestaand
    Public id As Long
    Public type As String
End Class
Public Class DossierStatus
    Public id As Integer
End Class
Public Class Kantoor
    Public id As Integer
End Class
Public Class Dossier
    Public omschrijving As String
    Public aanmaakdatum As String
    Public relatienummer As String
    Public dossierstatus As DossierStatus
    Public kantoor As Kantoor
End Class

Public Class Help
    Property href() As String
    Property title() As String
End Class

Public Class Links
    Property help() As Help
End Class

Public Class ErrorMessage
    Property path() As String
    Property message() As String
End Class

Public Class Embedded
    Property errors() As ErrorMessage()
End Class

''' <summary>
''' Describes an error reply: a total, a message, a help link, and per-field errors holding a path
''' and a message.
''' </summary>
Public Class Errors
    Property total() As Integer
    Property message() As String
    Property _links() As Links
    Property _embedded() As Embedded
End Class
#End Region

End Namespace
