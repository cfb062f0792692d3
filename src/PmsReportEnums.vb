' The report numbers put after "|PMS|" in the display stack's title slot. Their real values are not known;
' the sibling reports of both (StockReconciliationAllBreakageComp_main for the breakage reconciliation, the
' product-wise reports) put 5 there.
Public Enum PmsReportMenuItems
    StockReconciliationAllBreakage = 5
End Enum

Public Enum PmsReportType
    Product_Wise_Detailed_Master = 5
End Enum
