' Describes the credit application that SendCreditRequest sends as its JSON body. CreditRequest
' carries the applicant Form and the priced Product. The Form is split into consent, personal,
' living, work and financial parts, with optional partner and take-over parts. The Product holds
' its parameters, details and vehicle. Newtonsoft writes each public field under its own name, so
' renaming a field renames the JSON property. None of the types validates or cross-checks its
' fields, so keeping flags and filled parts consistent is left to the code that builds the
' request.
Namespace CR
Public Class CreditRequest
    Public applicationId As String
    Public form As Form
    ''' <summary>
    ''' This is CR.Product, the priced offer; BeldaVan.Product is the separate template type read by
    ''' GetProducten.
    ''' </summary>
    Public product As Product
    Public rrdi As String
    Public employeeNumber As String
End Class

Public Class Form
    Public email As String
    Public gdprForm As Gdprform
    Public personalForm As Personalform
    Public livingForm As Livingform
    Public workForm As Workform
    Public financialForm As Financialform
    ''' <summary>
    ''' This is a plain flag: nothing in these types ties it to whether partnerPersonalForm,
    ''' partnerWorkForm and partnerFinancialForm are set. Livingform has its own partner flag, which
    ''' is likewise independent.
    ''' </summary>
    Public partner As Boolean
    Public partnerPersonalForm As Partnerpersonalform
    Public partnerWorkForm As Partnerworkform
    Public partnerFinancialForm As Partnerfinancialform
    Public financeTakeOverForm As Financetakeoverform
    Public requiresFinancialProductAdvice As Boolean
    Public dealerCcEmail As String
End Class

Public Class Gdprform
    Public email As Boolean
    Public phone As Boolean
    Public sms As Boolean
    Public gdpr2 As Boolean
End Class

Public Class Personalform
    Public gender As String
    Public nationality As String
    Public firstName As String
    Public initials As String
    Public lastName As String
    ''' <summary>
    ''' Dates are passed as strings exactly as set, with no parsing or formatting on these types, so
    ''' whoever fills them decides the format.
    ''' </summary>
    Public dateOfBirth As String
    Public phoneNumber As String
    Public postalCode As String
    ''' <summary>
    ''' The postal code appears three ways: postalCode as text, postalCodeStart as a number and
    ''' postalCodeEnd as text. Nothing keeps them in agreement, and postalCodeStart goes out as 0
    ''' when unset and cannot hold leading zeros.
    ''' </summary>
    Public postalCodeStart As Integer
    Public postalCodeEnd As String
    ''' <summary>
    ''' houseNumber is numeric, so any letters or additions must go in houseNumberSuffix; it is sent
    ''' as 0 when unset.
    ''' </summary>
    Public houseNumber As Integer
    Public street As String
    Public city As String
    Public lastNameInfix As String
    Public houseNumberSuffix As String
    Public iban As String
End Class

Public Class Livingform
    Public maritalAgreement As String
    Public registeredPartnership As String
    Public livingSituation As String
    Public maritalStatus As String
    Public familySize As Integer
    Public expectedFamilySize As String
    Public livingSituationSince As String
    Public partner As Boolean
End Class

Public Class Workform
    Public workingSituation As String
    Public workingSituationSince As String
    Public profession As String
    Public employer As String
    Public employerPhoneNumber As String
    Public location As String
    Public tempPhase As String
    Public indefiniteContract As Boolean
    Public employedUntil As String
    Public socialType As String
    Public companyName As String
    Public kvkNumber As String
End Class

Public Class Financialform
    Public expectedIncome As String
    ''' <summary>
    ''' Money amounts are Single, which carries about seven significant digits, so large amounts can
    ''' lose their cents when serialized.
    ''' </summary>
    Public grossIncome As Single
    Public netIncome As Single
    Public pensionScheme As Boolean
    Public receivesAlimony As Boolean
    Public receivesAlimonyAmount As Single
    Public receivesAlimonyUntil As String
    Public paysAlimony As Boolean
    Public paysAlimonyAmount As Single
    Public paysAlimonyUntil As String
    Public childDayCare As Boolean
    Public childDayCareAmount As Single
    Public childDayCareBenefits As Single
    Public studentDebtOriginal As Single
    ''' <summary>
    ''' studentDebtMonthly is Integer while the other monthly amounts are Single, so it only holds
    ''' whole amounts.
    ''' </summary>
    Public studentDebtMonthly As Integer
    Public otherFinancialObligationsMonthly As Single
    Public otherFinancialObligationsDescription As String
    ''' <summary>
    ''' The applicant also has an iban on Personalform; both are sent when set, and nothing keeps
    ''' them equal.
    ''' </summary>
    Public iban As String
    Public rentCosts As Single
    Public rentBenefits As Single
    Public grossMortgagePayments As Single
    Public livingWithCosts As Single
End Class

''' <summary>
''' This is a field-for-field copy of Personalform but a separate type, so a field added to one is
''' not added to the other.
''' </summary>
Public Class Partnerpersonalform
    Public gender As String
    Public nationality As String
    Public firstName As String
    Public initials As String
    Public lastName As String
    Public dateOfBirth As String
    Public phoneNumber As String
    Public postalCode As String
    Public postalCodeStart As Integer
    Public postalCodeEnd As String
    Public houseNumber As Integer
    Public street As String
    Public city As String
    Public lastNameInfix As String
    Public houseNumberSuffix As String
    Public iban As String
End Class

Public Class Partnerworkform
    Public workingSituation As String
    Public workingSituationSince As String
    Public profession As String
    Public employer As String
    Public employerPhoneNumber As String
    Public location As String
    Public tempPhase As String
    Public indefiniteContract As Boolean
    Public employedUntil As String
    Public socialType As String
    Public companyName As String
    Public kvkNumber As String
End Class

''' <summary>
''' It has the same income and obligation fields as Financialform but no iban, rent, mortgage or
''' living-with cost fields, so those are sent for the applicant only.
''' </summary>
Public Class Partnerfinancialform
    Public expectedIncome As String
    Public grossIncome As Single
    Public netIncome As Single
    Public pensionScheme As Boolean
    Public receivesAlimony As Boolean
    Public receivesAlimonyAmount As Single
    Public receivesAlimonyUntil As String
    Public paysAlimony As Boolean
    Public paysAlimonyAmount As Single
    Public paysAlimonyUntil As String
    Public childDayCare As Boolean
    Public childDayCareAmount As Single
    Public childDayCareBenefits As Single
    Public studentDebtOriginal As Single
    Public studentDebtMonthly As Integer
    Public otherFinancialObligationsMonthly As Single
    Public otherFinancialObligationsDescription As String
End Class

Public Class Financetakeoverform
    Public financingCompany As String
    Public contractNumber As String
    Public licensePlate As String
End Class

Public Class Product
    Public productParameters As Productparameters
    Public productDetails As Productdetails
    Public financedAmount As Single
    Public monthlyAmount As Single
    Public annualPercentage As Single
    Public totalAmount As Single
    Public dealerContribution As Single
    Public commissionInterestCostType As String
    Public calculationDate As String
    Public vehicle As Vehicle
End Class

Public Class Productparameters
    ''' <summary>
    ''' quotationTemplateId also exists on Productdetails; both are sent, and nothing here keeps the
    ''' two values the same.
    ''' </summary>
    Public quotationTemplateId As String
    Public investment As Single
    Public deposit As Single
    Public duration As Integer
    Public remainingPayment As Single
    Public tradeInAmount As Single
    Public takeOverAmount As Single
End Class

Public Class Productdetails
    Public quotationTemplateId As String
    Public quotationTemplateName As String
    Public quotationTemplateGroup As String
    Public portal As String
    Public validFrom As String
    Public validTo As String
    Public productId As Integer
    Public productName As String
    Public contributionDealerPercentage As Single
    ''' <summary>
    ''' The dealer contribution is given both as a Single percentage and as Integer amounts, so the
    ''' amounts here carry no cents.
    ''' </summary>
    Public contributionDealerAmount As Integer
    Public contributionDealerMaxInvestmentAmount As Integer
    Public remainingPaymentAllowed As Boolean
    Public initialInterestRate As Single
    Public durationFrom As Integer
    Public durationTo As Integer
    Public downPaymentMinimumPercentage As Single
    Public actionMaximum As Integer
    Public isTrustAndGo As Boolean
    Public financedAmountMinimum As Integer
    Public productType As String
End Class

Public Class Vehicle
    Public vehicleDataType As String
    Public make As String
    Public model As String
    Public trim As String
    ''' <summary>
    ''' The brackets escape the Type keyword; the serialized property name is still type.
    ''' </summary>
    Public [type] As String
    Public price As Single
    Public fuelType As String
    Public condition As String
    Public makeId As Integer
    Public makeLocal As String
    Public dealerId As String
    Public buildYear As Integer
    Public licensePlate As String
    Public lcdvCode As String
    ''' <summary>
    ''' This is serialized under the uppercase name VIN, unlike the lowerCamelCase names of the
    ''' other fields.
    ''' </summary>
    Public VIN As String
    Public registrationDate As String
    Public mileage As Integer
End Class

End Namespace
