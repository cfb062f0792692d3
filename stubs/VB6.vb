' Stands in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library, which Mono
' does not ship): only VB6.Format, which SK_SaleTransferInvLossReport calls, handing on to
' Microsoft.VisualBasic's Format.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support
        Public Function Format(Expression As Object, Optional Style As String = "") As String
            Return Strings.Format(Expression, Style)
        End Function
    End Module

End Namespace
