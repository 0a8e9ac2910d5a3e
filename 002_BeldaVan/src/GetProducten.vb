''' <summary>
''' ResponseProducten is what GetProducten returns: Statuscode is always set, Producten is filled
''' from a 200 body, and Message is set only on other status codes. The types below mirror the
''' quotation-template JSON read into Producten.
''' </summary>
Public Class ResponseProducten
    Public Statuscode As String
    Public Message As String
    Public Producten As List(Of Product)
End Class

''' <summary>
''' Numeric values such as downPaymentFactor and minimumFinancedAmount are kept as the strings
''' received and must be parsed before any calculation.
''' </summary>
Public Class Product

    Public id As String
    Public name As String
    Public description As String
    Public downPaymentFactor As String
    Public minimumFinancedAmount As String
    Public minimumDuration As Integer
    Public maximumDuration As Integer
    Public durationStepSize As Integer
    Public takeOverAmountMinimum As String
    Public conditions As Conditions
    Public dealerContribution As Dealercontribution
    Public interestRate As Interestrate
    Public remainingPayment As Remainingpayment
End Class

Public Class Conditions
    Public anyOf() As Anyof
End Class

Public Class Anyof
    Public validFrom As Date
    Public validTo As Date
    Public makeId As List(Of Long)
    ''' <summary>
    ''' Declared as Object so that any JSON value fits: Newtonsoft yields plain values for numbers
    ''' and strings, and its own token objects for JSON objects and arrays.
    ''' </summary>
    Public model As Object
    Public trimLevel As String
    Public fuelType As List(Of String)
    Public vehicleType As List(Of String)
    Public vehicleCondition As List(Of String)
    Public rrdi As List(Of String)
    Public stock As Object
End Class

Public Class Dealercontribution
    Public factor As String
    Public amount As String
    Public maxFinancedAmount As String
End Class

Public Class Interestrate
    Public effectiveRateCalculation As String
    Public monthlyRateCalculation As String
    Public paymentsDue As String
    Public variable As String
    Public values As List(Of Value)
End Class

''' <summary>
''' One entry of a banded table, bounded by above and upTo, with the interest rate held as text.
''' </summary>
Public Class Value
    Public above As Object
    Public upTo As Object
    Public value As Value1
End Class

Public Class Value1
    Public interestRate As String
End Class

Public Class Remainingpayment
    Public calculation As String
    Public variable As String
    Public values() As Value2
End Class

Public Class Value2
    Public above As Object
    Public upTo As Object
    Public value As Value3
End Class

Public Class Value3
    Public minimumAmount As String
    Public maximumFraction As String
End Class
