' Search keys of one policy: contract and dossier number, plus id, name and birth date for two
' customers.
Namespace FF
Public Class Zoeksleutels
    Public contractNummer As String = ""
    Public klantId1 As Long
    Public naam1 As String = ""
    Public gebdatum1 As Date
    Public klantId2 As Long
    Public naam2 As String = ""
    Public gebdatum2 As Date
    Public dossierNr As String = ""
End Class
End Namespace
