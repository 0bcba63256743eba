Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text
Namespace IQADemo
''' <summary>
''' Declare statements bind the entry points of recoiqa.dll. With no Ansi or Unicode modifier,
''' Declare passes String arguments as ANSI, which fits the ASCII rule below. Sessions, DIB handles
''' and results all travel as 32-bit Integer values. IQA_Init gives the session that every other
''' call takes, and IQA_Done ends it. IQA_GetMeasureName writes into the caller's StringBuilder, so
''' the caller sets its capacity before the call.
''' </summary>
Public Class IQADemo

    ' IQADemo.vb
    '
    ' This file is used for interface with RECOIQA.dll command library to set image submission parameters
    ' and submit bitmap image for quality assesment. The IQA_Init function initializes the IQA engine and returns
    ' an handle, which is required for all other functions.
    '
    ' All string parameters are expected to be ASCII strings
    '
    ' The 32 bit DIB memory handle MUST be created with the DIB color table starting AFTER the compression mask (if any).
    ' It is important that this memory handle be allocated through the GlobalAlloc and allocated with the GHND or GMEM_MOVEABLE | GMEM_ZEROINIT
    ' options. The GHND sets the GMEM_DDESHARE rule which is required for passing the DIB memory handle through the windows
    ' clipboard. If the DIB is remote, this handle may also be sent directly to the dll.
    '
    ' vbCFDIB = 8 ' defines a memory DIB handle for the clipboard
    '
    '
    ' The IQA_Execute function requires a session handle which is the first value returned by the IQA_Init function
    ' and a DIB memory handle like the one created above. It returns the number of components found not counting
    ' the initial component
    '
    ' fnFrontImageSubType and fnBackImageSubType are bit wise flags as described below and the sum of these values is equal
    ' to the tag value. The parLanguage and parDocType should be specified using one of the following values
    ' Note that the baobb column (e.g. 1000dpi) is used when these values are specified as parameters  to the baobb function.
    '   parLanguage
    '	    langUnknown = 0
    '	    langNumeric = 0x0021 ' digits only from numeric, money or courtesy amount fields
    '	    langXAlphaNumeric = 0x0022 ' add x character
    '	    langACH = 0x0100 ' ACH Debit, Credit or Corporate CTX
    '	    langCBSA = 0x0301 ' Traveller's cheques
    '	    langFrench = 0x0409 ' Canadian French
    '	    langEnglish = 0x0809 ' Canadian English
    '   parDocType
    '	    docTypeCourtesy = 0x0304 ' Courtesy amounts
    '	    docTypeLegal = 0x0300 ' Legal amounts
    '	    docTypeHandwriting = 0x0302 ' Handwritting pads
    '	    docTypeDocument = 0x0303 ' Typewritten documents, 1000dpi
    '	    docTypeMagazine = 0x0305 ' Magazine quality, 1000dpi
    '	    docTypeForm = 0x0308 ' Draft bank forms
    '
    '
    Public Declare Function IQA_Init Lib "recoiqa.dll" (ByVal Name As String, ByVal Key As String) As Integer
    '
    ' Terminates the IQA library.
    '
    Public Declare Sub IQA_Done Lib "recoiqa.dll" (ByVal Session As Integer)
    '
    ' Analyze specified front and back DIBs. Generates a number of measures
    ' which can be data accessed via GetMeasure and GetMeasureName. Return nonzero for error.
    ' If the a file is specified then an introspection file is generated which can be return
    ' via GetIntrospectionData using the filename
    '
    Public Declare Function IQA_Execute Lib "recoiqa.dll" (ByVal Session As Integer, ByVal FrontDIBHandle As Integer, ByVal BackDIBHandle As Integer, ByVal FileName As String) As Integer
    '
    ' Set image submission parameter
    '
    Public Declare Function IQA_SetParameter Lib "recoiqa.dll" (ByVal Session As Integer, ByVal Parameter As Integer, ByVal Value As Integer) As Integer
    '
    ' Get image submission parameter
    '	Language                        = 0x010202 // majorParameter | 0x02[bank check] | 0x22[x alphanumeric]
    '	CurrencyName                	= 0x010301 // majorParameter | 0x03[traveler's cheques] | 0x01[CAD]
    '	AmountColumn                	= 0x01060A // majorParameter | 0x06[amount types] | 0x0A[right dollar column]
    '	AmountRow						= 0x01060B // majorParameter | 0x06[amount types] | 0x0B[row location of front info line]
    '	AmountType						= 0x01060C // majorParameter | 0x06[amount types] | 0x0C[way amounts are written out in CBSA forms]
    '	FontType						= 0x01070D // majorParameter | 0x07[font types] | 0x0D[Computer Generate - Laser Printer]
    '	CurrencyDenominations	        = 0x010804 // majorParameter | 0x08[Currency types] | 0x04[currency denominations]

    '	NumberLockout					= 0x02010101 // majorParameter | 0x02[parameter] | 0x01[number lockout] | value: TRUE means that all alphas characters are converted to numbers
    '	AlphaLockout					= 0x02010102 // majorParameter | 0x02[parameter] | 0x02[alpha lockout] | value: TRUE means that all Numeric characters are converted to alphas
    '	SignatureBox					= 0x02010103 // majorParameter | 0x02[parameter] | 0x03[alpha lockout] | value: TRUE specifies that a signature box is to be expected.
    '   DocType                         = 0x02010401 // majorParameter | 0x02[parameter] | 0x04[document types ] | 0x01[type of document: frm(0x0308)]
    '	LanguageType					= 0x02010501 // majorParameter | 0x02[parameter] | 0x05[language types] | 0x01[language type: Canadian French (0x0409)]
    '	AccountNumberLength 			= 0x02010601 // majorParameter | 0x02[parameter] | 0x06[Account types] | 0x01[Account number length] | value: account number length

    '	TotalAmountCompare				  = 0x02030902 // majorParamter | 0x02[parameter] | 0x039[store parametr]  | 0x02[individual total amout compare] 
    '	CourtesyTotalAmountCompare		  = 0x02030903 // majorParamter | 0x02[parameter] | 0x039[store parametr]  | 0x03[laserProcessed flag] 
    ' end of BankCheque.lib

    '    CurrencyInitCash               = 0x010301
    'Cdn Dollar
    '	CurrencyCheck                = 0x010302
    'Trv. Cheque Cdn
    '	CurrencyUSInit               = 0x010304
    'Currency US
    '	CurrencyEuroDollar           = 0x010305
    'Currency Euro
    '  CurrencyUSTravelerCheck      = 0x010306
    'Trv. Cheque in US
    '	CurrencyOthers               = 0x010309
    'Others
    '  RTOCurrencyCDNCash		    = 0x010501
    '  RTOCurrencyCDNCheck          = 0x010502
    '  RTOCurrencyUSWrittenTotal    = 0x010503
    '  RTOCurrencyTravelerCraCheck  = 0x010504
    '  RTOCurrencyUSTravelerCheck   = 0x010509

    ' Recognition Look UP Table in the following sequence:
    '      cdn CA cash
    '      cdn CA check
    '      RTO USWrittenTotal
    '      RTO Trv Craft Check
    '      RTO USADollar
    '	RTOCurrencyCDNCheck          = 0x010502
    'Trv. Cheques
    '	RTOCurrencyUSWrittenTotal    = 0x010503
    'US & other
    '	RTOCurrencyTravelerCraCheck  = 0x010504
    'Trv. Cheques
    '	RTOCurrencyUSTravelerCheck   = 0x010509
    'Trv. cheques in US
    '
    Public Declare Function IQA_GetParameter Lib "recoiqa.dll" (ByVal Session As Integer, ByVal Parameter As Integer) As Integer
    '
    ' Get specified measure and index
    '
    Public Declare Function IQA_GetMeasure Lib "recoiqa.dll" (ByVal Session As Integer, ByVal Measure As Integer, ByVal Index As Integer) As Integer
    '
    ' Get specified measure name and index
    '
    Public Declare Function IQA_GetMeasureName Lib "recoiqa.dll" (ByVal Session As Integer, ByVal Measure As Integer, ByVal Index As Integer, ByVal Buffer As StringBuilder) As Integer
End Class
End Namespace
