Namespace Cylaza.Mediware.CAS.Domain
    ' One item of a purchase order preparation: the indent master (INM), its detail (IND) and the order (OR).
    Public Class POprepIndentPODto
        Public Property INMslno As String
        Public Property INMno As String
        ''' <summary>
        ''' SavePOprep reads the INM values only from the first item of its list, so the same fields
        ''' on later items are never written.
        ''' </summary>
        Public Property INMdate As DateTime
        Public Property INMoucode As String
        Public Property INMtype As String
        Public Property INMremarks As String
        Public Property INMcancel As String
        Public Property INMuser As String
        Public Property INMstore As String
        Public Property INMmark As String
        Public Property INMfinyear As String
        Public Property INMmhcode As String
        ''' <summary>
        ''' The IND values of each item become one ph_indentdet row, numbered by the item's 1-based
        ''' position in the list, not by INDslno.
        ''' </summary>
        Public Property INDslno As String
        Public Property INDitem As String
        Public Property INDqty As Double
        Public Property INDstore As String
        Public Property INDmark As String
        Public Property INDmarkLevel As String
        Public Property INDsupplier As String
        Public Property INDrate As Double
        Public Property INDordQty As Double
        Public Property INDitnslno As String
        Public Property INDmhcode As String
        ''' <summary>
        ''' The OR values reach ph_order only when SavePOprep gets directPO True, one row per item,
        ''' keyed by the new indent number.
        ''' </summary>
        Public Property ORdate As DateTime
        Public Property ORitem As String
        Public Property ORrate As Double
        ''' <summary>
        ''' The stock and level values are held as text and bound as they are to the or_qoh to
        ''' or_reorder columns.
        ''' </summary>
        Public Property ORqoh As String
        Public Property ORphqoh As String
        Public Property ORminimum As String
        Public Property ORmedium As String
        Public Property ORmaximum As String
        Public Property ORreorder As String
        ''' <summary>
        ''' This quantity is stored as orn_manual, which GePreviousOrderForItems and
        ''' GetDateWiseOrderData read back.
        ''' </summary>
        Public Property ORmanual As Double
        Public Property ORfree As Double
        Public Property ORsupplier As String
        Public Property ORstore As String
        Public Property ORinno As String
        Public Property ORfinyear As String
        Public Property ORincslno As String
        Public Property ORmhcode As String
    End Class
End Namespace
