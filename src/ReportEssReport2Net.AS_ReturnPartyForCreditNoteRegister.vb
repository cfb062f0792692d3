Imports System.Math
Imports ADODB
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Builds a comma-separated list of party codes with credit notes, sales returns or
    ''' transfer-out returns dated from ReportFromDate to EndDate that include a product of a
    ''' company in compnm. compnm is pasted into the IN clause as text, so it must already be a
    ''' valid list.
    ''' </summary>
    Private Function AS_ReturnPartyForCompanyWiseCreditNoteREgister_090411(ByVal compnm As String, ByVal constring As String) As String
        ' Any failing statement is skipped, so a failed connection or query returns an empty
        ' string instead of raising.
        On Error Resume Next
        Dim err1 As New clsPmsErrorLog
        Dim tc As New ADODB.Connection
        tc.Open(constring)

        Dim SC1 As String = ""
        Dim SC2 As String = ""
        Dim SC3 As String = ""
        Dim t3 As New ADODB.Recordset
        ' Dates go inside # in month/day/year order, and both the start and end dates are
        ' included.
        SC1 = "SELECT DISTINCT party.pname, party.pcode FROM (((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) INNER JOIN party ON credit.pcode = party.pcode) INNER JOIN product Pro ON creditdetail.pno1 = Pro.pno1) WHERE (credit.creditdate >= #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#) AND (credit.creditdate <= #" & Format(EndDate, "MM\/dd\/yyyy") & "#)  AND (Pro.company IN (" & compnm & "))"

        ' Sales returns link the sale header to its detail through sale.invno =
        ' salesreturndetail.creditno, and transfer-out returns do the same below.
        SC2 = "SELECT DISTINCT party.pname, party.pcode FROM (((sale INNER JOIN salesreturndetail ON sale.invno= salesreturndetail.creditno) INNER JOIN party ON sale.pcode = party.pcode) INNER JOIN product Pro ON salesreturndetail.pno1 = Pro.pno1) WHERE (sale.invdate>= #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#) AND (sale.invdate<= #" & Format(EndDate, "MM\/dd\/yyyy") & "#)  AND (Pro.company IN (" & compnm & "))"

        SC3 = "SELECT DISTINCT party.pname, party.pcode FROM (((transferout INNER JOIN toutreturndetail ON transferout.invno= toutreturndetail.creditno) INNER JOIN party ON transferout.pcode = party.pcode) INNER JOIN product Pro ON toutreturndetail.pno1 = Pro.pno1) WHERE (transferout.invdate>= #" & Format(ReportFromDate, "MM\/dd\/yyyy") & "#) AND (transferout.invdate<= #" & Format(EndDate, "MM\/dd\/yyyy") & "#)  AND (Pro.company IN (" & compnm & "))"
        Dim SCA As String = ""
        ' DISTINCT applies within each part only, and union All keeps repeats across parts. A
        ' party with both a credit note and a sales return, say pcode 5, appears twice, as in
        ' "5,8,5".
        SCA = SC1 & " union All " & SC2 & " union All " & SC3
        t3 = Nothing
        t3 = New ADODB.Recordset
        t3.Open(SCA, tc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim sa As String = ""
        ' State 1 means open. The static cursor makes RecordCount a true count, so an empty result
        ' skips the loop and leaves sa empty.
        If t3.State = 1 AndAlso t3.RecordCount > 0 Then
            While t3.EOF = False
                ' The first code starts the list with no leading comma. For example, codes 3, 7
                ' and 9 give "3,7,9".
                If sa = "" Then
                    sa = t3.Fields("pcode").Value
                Else
                    sa = sa & "," & t3.Fields("pcode").Value
                End If
                t3.MoveNext()
            End While
        Else
        End If
        If IsNothing(t3) = False Then
            If t3.State = 1 Then
                t3.Close()
            End If
            t3 = Nothing
        End If
        ' The function's own name carries the result, and an empty string means no party matched
        ' or a step failed.
        AS_ReturnPartyForCompanyWiseCreditNoteREgister_090411 = sa
        sa = ""
        tc.Close()
        t3 = Nothing
        GC.Collect()
    End Function
    ''' <summary>
    ''' Lists party codes that have any credit note, sale or transfer-out dated from cdt1 to cdt2.
    ''' It uses the caller's dates rather than ReportFromDate and EndDate, and it reads header
    ''' tables only, with no product or company filter.
    ''' </summary>
    Private Function AS_ReturnPartyForPartyWiseCreditNoteREgister_060411(ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date) As String
        On Error Resume Next
        Dim err1 As New clsPmsErrorLog
        Dim tc As New ADODB.Connection
        tc.Open(constring)

        Dim t As New ADODB.Recordset
        Dim SC As String = ""
        Dim SC1 As String = ""
        Dim SC2 As String = ""
        SC = "SELECT DISTINCT party.pname, credit.pcode FROM (credit INNER JOIN party ON credit.pcode = party.pcode) Where (credit.creditdate >= #" & Format(cdt1, "MM\/dd\/yyyy") & "#) And (credit.creditdate <= #" & Format(cdt2, "MM\/dd\/yyyy") & "#)"
        SC1 = "SELECT DISTINCT party.pname, sale.pcode FROM (sale INNER JOIN party ON sale.pcode = party.pcode) Where (sale.invdate >= #" & Format(cdt1, "MM\/dd\/yyyy") & "#) And (sale.invdate <= #" & Format(cdt2, "MM\/dd\/yyyy") & "#)"
        SC2 = "SELECT DISTINCT party.pname, transferout.pcode FROM (transferout INNER JOIN party ON transferout.pcode = party.pcode) Where (transferout.invdate >= #" & Format(cdt1, "MM\/dd\/yyyy") & "#) And (transferout.invdate <= #" & Format(cdt2, "MM\/dd\/yyyy") & "#)"
        Dim SCA As String = ""
        ' Plain union drops repeated rows across the three parts. Each pcode joins to one party
        ' row, so each code appears once in the list.
        SCA = SC & " union " & SC1 & " union " & SC2
        t = Nothing
        t = New ADODB.Recordset
        t.Open(SCA, tc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim sa As String = ""
        If t.RecordCount > 0 Then
            While t.EOF = False
                If sa = "" Then
                    sa = t.Fields("pcode").Value
                Else
                    sa = sa & "," & t.Fields("pcode").Value
                End If
                t.MoveNext()
            End While
        Else
        End If
        If IsNothing(t) = False Then
            If t.State = 1 Then
                t.Close()
            End If
            t = Nothing
        End If
        ' Returns the codes joined by commas, or an empty string when nothing matched.
        AS_ReturnPartyForPartyWiseCreditNoteREgister_060411 = sa
        sa = ""
        tc.Close()
        t = Nothing
        GC.Collect()
    End Function

    ''' <summary>
    ''' Returns the product numbers of companies in CompCode that appear on credit notes, sales
    ''' returns or transfer-out returns of the parties in parts, dated from ReportFromDate to
    ''' EndDate. Both lists are pasted into IN clauses as text. If either is empty the clause is
    ''' empty, the open fails and the result is an empty string.
    ''' </summary>
    Private Function AS_GetProductNameUsedInDateBySelectedParties_090411(ByVal parts As String, Optional ByVal CompCode As String = "", Optional ByVal constring As String = "") As String
        On Error Resume Next
        Dim err1 As New clsPmsErrorLog
        Dim tc As New ADODB.Connection
        tc.Open(constring)

        Dim t As New ADODB.Recordset
        Dim SC As String
        Dim sa As String = ""
        ' The company filter in WHERE drops detail rows with no matching product, so each LEFT
        ' OUTER JOIN keeps only matched products. Union removes products repeated across the three
        ' sources.
        SC = "SELECT DISTINCT product.pname AS Product, product.pno1 AS Product_NO FROM ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT OUTER JOIN product ON creditdetail.pno1 = product.pno1) WHERE credit.creditdate>=#" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# AND  credit.creditdate <=#" & Format(EndDate, "MM\/dd\/yyyy") & "# AND (credit.pcode IN (" & parts & ")) and product.company in (" & CompCode & ") Union  SELECT DISTINCT product_1.pname AS Product, product_1.pno1 AS Product_NO FROM ((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT OUTER JOIN product product_1 ON salesreturndetail.pno1 = product_1.pno1)  WHERE sale.invdate>=#" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and sale.invdate<=#" & Format(EndDate, "MM\/dd\/yyyy") & "#  AND (sale.pcode IN (" & parts & ")) and product_1.company in (" & CompCode & ") Union  SELECT DISTINCT product_2.pname AS Product, product_2.pno1 AS Product_NO FROM ((transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT OUTER JOIN product product_2 ON toutreturndetail.pno1 = product_2.pno1) WHERE transferout.invdate>=#" & Format(ReportFromDate, "MM\/dd\/yyyy") & "# and transferout.invdate<=#" & Format(EndDate, "MM\/dd\/yyyy") & "# AND (transferout.pcode IN (" & parts & ")) and product_2.company in (" & CompCode & ")"


        t = Nothing
        t = New ADODB.Recordset
        t.Open(SC, tc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        If t.State = 1 AndAlso t.RecordCount > 0 Then
            While t.EOF = False
                If sa = "" Then
                    ' ADO field lookup ignores case, so "product_no" finds the Product_NO alias.
                    sa = t.Fields("product_no").Value
                Else
                    sa = sa & "," & t.Fields("product_no").Value
                End If
                t.MoveNext()
            End While
        Else
        End If
        ' The recordset is closed only if it opened, and the connection is closed after it.
        If IsNothing(t) = False Then
            If t.State = 1 Then
                t.Close()
            End If
            t = Nothing
        End If
        AS_GetProductNameUsedInDateBySelectedParties_090411 = sa
        tc.Close()
        t = Nothing
        GC.Collect()
    End Function

    ''' <summary>
    ''' Lists every product number found on credit notes, sales returns or transfer-out returns
    ''' dated from cdt1 to cdt2, with no party or company filter.
    ''' </summary>
    Private Function AS_GetProductNameUsedInDate_060411(ByVal constring As String, ByVal cdt1 As Date, ByVal cdt2 As Date) As String
        On Error Resume Next
        Dim err1 As New clsPmsErrorLog
        Dim tc As New ADODB.Connection
        tc.Open(constring)

        Dim t As New ADODB.Recordset
        Dim SC As String = ""
        Dim SC1 As String
        Dim SC2 As String
        Dim SC3 As String
        Dim sa As String = ""

        SC1 = "SELECT DISTINCT [product].[pname] as Product, [product].[pno1] as Product_NO FROM  ((credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT OUTER JOIN product ON creditdetail.pno1 = [product].[pno1]) WHERE  credit.creditdate BETWEEN #" & Format(cdt1, "MM\/dd\/yyyy") & "# AND #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        ' Columns of a union take their names from the first select, so the aliases set in SC1
        ' name these columns too.
        SC2 = " SELECT DISTINCT [product].[pname], [product].[pno1] FROM ((sale INNER JOIN salesreturndetail ON sale.invno = salesreturndetail.creditno) LEFT OUTER JOIN product ON salesreturndetail.pno1 = [product].[pno1]) where sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# AND #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        SC3 = " SELECT DISTINCT [product].[pname], [product].[pno1] FROM   ((transferout INNER JOIN toutreturndetail ON transferout.invno = toutreturndetail.creditno) LEFT OUTER JOIN product ON toutreturndetail.pno1 = [product].[pno1]) where transferout.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# AND #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        ' The union is wrapped as a derived table so that only the product number column is read.
        ' Union has already removed duplicate name and number pairs.
        SC = "Select product_no  from (" & SC1 & " union  " & SC2 & " union  " & SC3 & ")"
        t = Nothing
        t = New ADODB.Recordset
        t.Open(SC, tc, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' With no rows, or if the query failed, sa stays empty.
        If t.RecordCount > 0 Then
            While t.EOF = False
                If sa = "" Then
                    sa = t.Fields("product_no").Value
                Else
                    sa = sa & "," & t.Fields("product_no").Value
                End If
                t.MoveNext()
            End While
        Else
        End If
        If IsNothing(t) = False Then
            If t.State = 1 Then
                t.Close()
            End If
            t = Nothing
        End If
        ' The product numbers are returned as one comma-separated string, for example "12,40,41".
        AS_GetProductNameUsedInDate_060411 = sa
        tc.Close()
        t = Nothing
        GC.Collect()
    End Function

End Class
