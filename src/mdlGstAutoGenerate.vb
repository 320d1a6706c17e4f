''' <summary>
''' Two option holders carry the settings for automatically generating GSTR-1 and GSTR-3B reports: a
''' date range, flags and integer choices. Each constructor sets defaults: both dates to today,
''' validation off and continue-anyway on. Nothing here reads or checks the values, so callers
''' adjust them before passing them on.
''' </summary>
Public Class GSTR1AutoGenerateOptions
    ''' <summary>
    ''' The ten codes run from 0 to 9, and the constructor picks 2.
    ''' </summary>
    Public Const SupplyOptionIncludeNone As Integer = 0
    Public Const SupplyOptionExemptedNilratedAll As Integer = 1
    Public Const SupplyOptionExemptedNilratedHsn As Integer = 2
    Public Const SupplyOptionExemptedAll As Integer = 3
    Public Const SupplyOptionExemptedHsn As Integer = 4
    Public Const SupplyOptionNilratedAll As Integer = 5
    Public Const SupplyOptionNilratedHsn As Integer = 6
    Public Const SupplyOptionNonGstAll As Integer = 7
    Public Const SupplyOptionNonGstHsn As Integer = 8
    Public Const SupplyOptionHsnFromB2B As Integer = 9

    ''' <summary>
    ''' The initializer gives Date.MinValue, which the constructor replaces with today.
    ''' </summary>
    Public Property FromDate As New Date
    Public Property ToDate As New Date

    Public Property GenerateJson As New Boolean
    Public Property ValidateBeforeGenerate As New Boolean
    Public Property ContinueAnyway As New Boolean

    Public Property RegisteredPartyIncludeCredit As New Boolean
    Public Property UnregisteredPartyIncludeCredit As New Boolean

    Public Property SupplyOptionIndex As New Integer

    Public Sub New()
        FromDate = Date.Today
        ToDate = Date.Today

        GenerateJson = True
        ValidateBeforeGenerate = False
        ContinueAnyway = True

        ' Unlike the GSTR-3B defaults below, only registered-party credit is included here.
        RegisteredPartyIncludeCredit = True
        UnregisteredPartyIncludeCredit = False

        ' Nothing in this class limits the property to the 0 to 9 constants above.
        SupplyOptionIndex = SupplyOptionExemptedNilratedHsn
    End Sub

End Class

Public Class GSTR3BAutoGenerateOptions
    ''' <summary>
    ''' This is the only style code defined, and it is also the default; ReportStyle accepts any
    ''' integer.
    ''' </summary>
    Public Const ReportStyleNewGstr3B As Integer = 2

    Public Property FromDate As New Date
    Public Property ToDate As New Date

    Public Property ReportStyle As New Integer

    Public Property RegisteredPartyIncludeCredit As New Boolean
    Public Property UnregisteredPartyIncludeCredit As New Boolean

    Public Property UseInvoiceDate As New Boolean

    Public Property ValidateBeforeGenerate As New Boolean
    Public Property ContinueAnyway As New Boolean

    Public Property OpenExcelAfterGenerate As New Boolean

    Public Sub New()
        FromDate = Date.Today
        ToDate = Date.Today

        ReportStyle = ReportStyleNewGstr3B

        RegisteredPartyIncludeCredit = True
        ' Both party kinds include credit by default.
        UnregisteredPartyIncludeCredit = True
        UseInvoiceDate = False

        ValidateBeforeGenerate = False
        ContinueAnyway = True

        OpenExcelAfterGenerate = False
    End Sub

End Class
