' Stands in for the COM class Scripting.Dictionary (scrrun.dll) that CreateObject asks for in
' NK_PRODUCT_WISE_RETURN_SUPPLIER, AS_CompanyWise_PendingPurchaseOrder_withbat and
' SK_DailySaleTransferReport. Mono's CreateObject finds it by its ProgId.
' Only Exists and the default Item are here.
Namespace Scripting

    <System.Runtime.InteropServices.ProgId("Scripting.Dictionary")>
    Public Class Dictionary
        Private ReadOnly items As New System.Collections.Generic.Dictionary(Of Object, Object)

        Public Function Exists(Key As Object) As Boolean
            Return items.ContainsKey(Key)
        End Function

        ' Reading a key that is not there adds it with an empty value, as Scripting.Dictionary does.
        Default Public Property Item(Key As Object) As Object
            Get
                Dim v As Object = Nothing
                If Not items.TryGetValue(Key, v) Then items(Key) = Nothing
                Return v
            End Get
            Set(value As Object)
                items(Key) = value
            End Set
        End Property
    End Class

End Namespace
