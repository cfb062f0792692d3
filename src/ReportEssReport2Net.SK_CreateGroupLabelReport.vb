Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Drawing
Partial Public Class ReportEssReport2Net

    ''' <summary>
    ''' Fills MSHFlexGrid1 on myform with labels, P_K to a row. Each party from P_TParty takes one
    ''' column of a band, with one non-empty field per row, and bands stack down the grid. P_Fields
    ''' is the select list, P_GField holds the field names and P_GPrefix holds the matching
    ''' prefixes.
    ''' </summary>
    Public Sub SK_CreateGroupLabelReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TGroup As Object, ByVal P_TParty As Object, ByVal P_GField As Object, ByVal P_GPrefix As Object, ByVal P_K As Object, ByVal P_Fields As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped, so the loop carries on past a failed query or a bad
        ' field name instead of stopping the report.
        On Error Resume Next
        Dim cmdstring As String
        Dim vform As New clsPmsErrorLog
        Dim errorlogstatus As Boolean
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim processstring As String
        Dim processid As Integer
        Dim p_Qty As Long
        Dim p_amount As Double
        Dim p_rate As Double
        Dim p_vouno As Integer
        Dim j As Integer
        Dim status_amount As Integer
        Dim rsa As New ADODB.Recordset
        Dim rsg As New ADODB.Recordset

        Dim p_select As String
        Dim p_Grpselect As String
        Dim p_Partywise As Integer

        Dim p_GName As String
        Dim p_GDate As String
        Dim p_PName As String
        Dim p_PDate As String
        Dim p_Pcode As String
        Dim i As Integer
        Dim k As Integer
        Dim VcrFOR As Object
        Dim vno As Double
        Dim ty As Integer
        Dim newstr As String
        Dim vcmdstring As String
        Dim Mainstring As String


        Dim RecString As String
        Dim frstr As String
        Dim P_Grec As Integer
        Dim P_Precno As Long
        Dim P_Ghttlrowcount As Integer
        Dim P_Phttlrowcount As Long
        Dim processcaption As String
        Dim P As Integer
        Dim row_loop As Integer
        Dim exportstring As String
        Dim y As Double
        Dim Z As Double
        Dim nGRecord As Long

        If letterformat = 0 Then myform.Show() Else myform.Hide()


        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "CREATE GROUP LABEL REPORT "
        myform.Text = "|| Label Group Information ||"
        p_select = "Select " & P_Fields & " From Party"
        ' P_K sets the number of label columns. Row 0 becomes the fixed header row.
        myform.MSHFlexGrid1.set_Cols(P_K)

        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        y = 0
        Z = 0
        k = 0
        ' P_TParty is a comma list of party codes placed unquoted in the IN list. Parties come in
        ' name order, which is the order in which they fill the columns.
        p_Grpselect = "select * from party where pcode in (" & P_TParty & ") order by pname"
        rsg = Nothing
        rsg = New ADODB.Recordset
        ' A static cursor makes RecordCount and AbsolutePosition usable for the progress count.
        rsg.Open(p_Grpselect, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified, CommandTypeEnum.adCmdUnspecified)
        nGRecord = rsg.RecordCount
        Do While Not rsg.EOF
            If (letterformat = 0) Then
                P_Grec = rsg.AbsolutePosition
                p_Qty = P_Grec
                processcaption = "Create Group Label Report"
                ' The progress window is used only when the form is shown. The first record opens
                ' it, and each later record asks pmsProcessStatus. A true result closes the
                ' recordset and connection and leaves the grid as filled so far.
                If Val(p_Qty) = 1 Then
                    processid = pmsSetProcess("Please Wait !!! Preparing Report.....", processcaption)
                Else
                    If pmsProcessStatus(processid, "") Then
                        rsg.Close()
                        cn.Close()
                        pmsCloseProcess(processid)
                        Exit Sub
                    End If

                End If
                processstring = "Gathering Information....."
            End If

            ' y = 0 starts a new band. Rows is first cut back to k + 1, so the band starts one row
            ' below the last filled row, which leaves a blank spacer row. Then room is added for
            ' every field plus one. Example: three fields filled rows 1 to 3, so k is 4, the next
            ' band starts at row 5 and row 4 stays empty.
            If y = 0 Then
                myform.MSHFlexGrid1.Rows = k + 1
                P_Ghttlrowcount = myform.MSHFlexGrid1.Rows
                Z = P_Ghttlrowcount
                myform.MSHFlexGrid1.Rows = P_Ghttlrowcount + (UBound(P_GField, 1) + 1) + 1
            End If
            p_GName = rsg.Fields("pname").Value
            rsa = Nothing
            rsa = New ADODB.Recordset
            ' The party's fields come from a fresh query on its name, with single quotes doubled
            ' for the SQL literal. The first matching row is used.
            rsa.Open(p_select & " Where Pname in ('" & Replace(p_GName, "'", "''") & "')", cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified, ADODB.CommandTypeEnum.adCmdUnspecified)

            ' Only fields with a value take a row, so labels in one band can differ in height. k
            ' tracks one past the lowest row used in any column.
            For i = LBound(P_GField, 1) To UBound(P_GField, 1)
                frstr = LTrim(RTrim(P_GField(i)))
                ' A null field gives an empty string here and is skipped, like a blank value.
                If (rsa.Fields((frstr) & "").Value).ToString() <> "" Then
                    myform.MSHFlexGrid1.set_TextMatrix(Z, y, P_GPrefix(i) & " " & rsa.Fields(frstr & "").Value)


                    ' The prefix and value are joined with a space and then trimmed, so an empty
                    ' prefix leaves no leading space.
                    myform.MSHFlexGrid1.set_TextMatrix(Z, y, LTrim(RTrim(myform.MSHFlexGrid1.get_TextMatrix(Z, y))))
                    Z = Z + 1
                    If Z > k Then
                        k = Z
                    End If
                End If
            Next

            myform.MSHFlexGrid1.set_ColAlignment(y, 2)
            myform.MSHFlexGrid1.set_ColAlignmentfixed(y, 2)
            myform.MSHFlexGrid1.set_ColWidth(y, 3000)
            y = y + 1
            ' Z goes back to the band's first row for the next column. When y passes the last
            ' column it wraps to 0, and the next party opens a new band.
            Z = P_Ghttlrowcount
            P = myform.MSHFlexGrid1.get_Cols() - 1
            If y > P Then y = 0
            If Not IsNothing(rsa) Then
                If rsa.State = 1 Then rsa.Close()
                rsa = Nothing
            End If
            rsg.MoveNext()
        Loop
        ' This trims the spare rows added for each band. FixedRows needs a row below it, so an
        ' empty result gets one blank extra row.
        myform.MSHFlexGrid1.Rows = k + 1
        If myform.MSHFlexGrid1.Rows > 1 Then
            myform.MSHFlexGrid1.FixedRows = 1
        Else
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.FixedRows = 1
        End If
        myform.mshflexgrid1.fixedrows = 1

        If Not IsNothing(rsg) Then
            If rsg.State = 1 Then rsg.Close()
            rsg = Nothing
        End If
        pmsCloseProcess(processid)
        ' The user log gets the form caption and at most 200 characters of the report title.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        cn.Close()
        rsa = Nothing
        rsg = Nothing
        GC.Collect()
    End Sub

End Class
