''' <summary>
''' A legislative document that also carries a bill type, measure ID, number, and House, Senate and
''' conference draft numbers.
''' </summary>
Public Interface Measure
    Inherits LegislativeDocument

    Property BillType() As String
    Property MeasureID() As Integer
    Property Number() As Integer
    Property HseDraft() As Integer
    Property SenDraft() As Integer
    Property ConfDraft() As Integer
End Interface
