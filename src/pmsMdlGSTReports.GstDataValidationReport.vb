' Runs the GST data validation report by deciding which of up to 33 numbered checks to run,
' storing their titles under fixed keys "1" to "40" in the shared ZENMEVEX_SPD, and then calling
' ZENMEVEX_GstValidationReport, which reads them. An interactive call (bgworkr False) first asks
' MRV_ValidationOfTaxTable whether tax is prepared and may ask whether to validate. It then either
' shows a tick-box picker built from a comma list of titles, or presets every title. A background
' call skips all dialogs and presets every title. ZENMEVEX_SPD must be filled before the report
' call, so every exit taken earlier leaves the report unrun.
Imports System.Data
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing
Imports brimeRa.AdvanceReportTextStyle
Imports System.IO.Compression
Imports brimeRa.JK_ModMsgBoxTextStyle
Imports System.Reflection
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Returns "EXITPMS" only when the user picks Exit on the tax prompt. Every other path ends
    ''' without a Return and so gives Nothing. Serials 23 to 27 and 29 to 33 are offered only when
    ''' EINVCETYPE is True, and serials 23 to 27 also depend on the "Yes" answers in column 1 of
    ''' dtMn rows 9, 5 and 7. dtMn is read only under EINVCETYPE. gstinout True means every check
    ''' runs without a picker.
    ''' </summary>
    Public Function MRV_GstValidationReport_Main(Optional dg As DataGridView = Nothing, Optional lbl As Label = Nothing, Optional ByVal gstinout As Boolean = False, Optional ByVal cdt1 As Date = #12:00:00 AM#, Optional ByVal cdt2 As Date = #12:00:00 AM#, Optional ByVal opdt1 As Date = #12:00:00 AM#, Optional ByVal opdt2 As Date = #12:00:00 AM#, Optional bgworkr As Boolean = False, Optional gridorexcel As Boolean = False, Optional pBar As System.Windows.Forms.ProgressBar = Nothing, Optional ByVal ConnectionString As String = "", Optional wbkname As String = "GST_VALIDATION", Optional RPTTYPE As Integer = 1, Optional frm2 As Object = Nothing,
                                                         Optional EINVCETYPE As Boolean = False, Optional ByVal bill_no As String = "", Optional ByVal dtMn As DataTable = Nothing, Optional RegisterType As String = "Register Wise", Optional SkipValidateQuestion As Boolean = False)
        ' From here on a run-time error does not stop the function: execution moves to the next
        ' statement. For example, a failed grid read leaves its title empty, and the label update
        ' and report call still happen.
        On Error Resume Next
        Dim tst_radio As Boolean = False
        ' With an empty ConnectionString a connection is opened inside this block. Only gcn2 below
        ' is used by the rest of the function.
        If ConnectionString = "" Then
            Dim gConnectionString As OleDbConnection
            gConnectionString = New OleDbConnection
            Call pmsOpenConnection(gConnectionString)
        Else

        End If
        ' gcn2 is opened whatever ConnectionString holds. It is the connection handed to the tax
        ' check and to the picker, so it has to be open before either of them runs.
        Dim gcn2 As OleDbConnection
        gcn2 = New OleDbConnection

        Call pmsOpenConnection(gcn2)
        Dim rcnt As Integer

        ' Each title variable starts empty. It stays empty when its check is not offered or not
        ' ticked, and an empty title is what goes into ZENMEVEX_SPD for that key.
        Dim _1_1_LIST_OF_PARTY_HAVING_WRONG_GST_NO As String = ""
        Dim _1_2_LIST_Of_SUPPLIER_HAVING_WRONG_GST_NO As String = ""
        Dim _1_3_LIST_OF_PRODUCT_WHICH_HSN_CODE_IS_NOT_DEFINED As String = ""
        Dim _1_4_REPORT_FOR_CREDIT_DEBIT_WHOSE_POSTINGINACCOUNT_IS_FALSE As String = ""
        Dim _1_5_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_EXEMPTED_NIL__ZERO_RATED_PRODUCT As String = ""
        Dim _1_6_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_GST_APPLICABLE_PRODUCT As String = ""
        Dim _1_7_PARTY_BILL_WISE_REPORT_FOR_WRONG_TAX_APPLIED_ON_PARTY_ACCORDING_TO_ITS_STATE As String = ""
        Dim _1_8_LIST_OF_PARTY_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED As String = ""
        Dim _1_9_LIST_OF_SUPPLIER_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED As String = ""
        Dim _1_10_LIST_OF_INVALID_INVOICES_DEFINED_FOR_BILL As String = ""
        Dim _1_11_LIST_OF_INVALID_TAXPLAN_USED_IN_BILL As String = ""
        Dim _1_12_LIST_OF_PRODUCT_WHOSE_UNIT_QUANTITY_CODE__UQC__IS_NOT_DEFINED As String = ""
        Dim _1_13_LIST_OF_TAX_USED_IN_INVOICE_BUT_NOT_ADDED_TO_TAX_STRUCTURE_MASTER As String = ""
        Dim _1_14_LIST_OF_CREDIT_NOTES_WHICH_CONTAINS_MULTIPLE_INVOICES As String = ""
        Dim _1_15_LIST_OF_CREDIT_NOTES_WHICH_RETURN_INVOICE_NO_IS_NOT_MENTIONED As String = ""
        Dim _1_16_LIST_OF_PRODUCT_HAVING_WRONG_HSN_HARMONIZED_SYSTEM_NOMENCLATURE As String = ""
        Dim _1_17_LIST_OF_DEBIT_NOTES_HAVING_TAX_FOR_UNREGISTERED_PARTY As String = ""
        Dim _1_18_LIST_OF_PRODUCTS_WHOSE_INPUT_TAX_CREDIT_ITC_CANT_BE_AVAILED As String = ""
        Dim _1_19_LIST_OF_INVOICES_CONTANING_BOTH_ITC_ELIGIBLE_AND_NON_ELIGIBLE_PRODUCTS As String = ""
        Dim _1_20_LIST_OF_PARTY_WHOSE_ADDRESS_OR_CITY_OR_PHONE_OR_STATE_OR_PINCODE_IS_NOT_DEFINED As String = ""
        Dim _1_21_LIST_OF_SUPPLIER_WHOSE_STATE_OR_PINCODE_IS_NOT_DEFINED As String = ""
        Dim _1_22_COMPANY_INFORMATION_IS_NOT_CORRECT As String = ""

        ' Validate holds the picker's item list: a "|SL|" prefix, then comma-separated titles,
        ' each beginning with its own serial and a dot.
        Dim Validate As String
        ' einvoice_condt collects the optional e-invoice titles for serials 23 to 27. It is
        ' appended to Validate as one piece.
        Dim einvoice_condt As String
        Dim _2_3_LIST_OF_PRODUCT_HAVING_VEHICLE_NO_DIFFERENT_WITH_TRANSPORTATION_DATE_WITH_SAME_BILL_NO As String = ""
        Dim _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME As String = ""
        Dim _2_5_LIST_OF_BILL_ALL_PRODUCT_BATCHCODES_ARE_SAME As String = ""
        Dim _1_23_LIST_OF_PRODUCT_HAVING_WRONG_HSN As String = ""
        Dim _2_6_LIST_OF_TRASPORTER_NAME_IS_EMPTY As String = ""
        Dim _2_4_LIST_OF_TRASPORTATION_ID_IS_EMPTY As String = ""
        Dim _2_5_LIST_OF_TRASPORTATION_MODE_IS_EMPTY As String = ""
        Dim _2_5_LIST_OF_TRASPORTATION_DISTANCE_IS_EMPTY As String = ""
        Dim _2_2_LIST_OF_TRASPORTATION_NO_IS_EMPTY As String = ""
        Dim _2_1_VEHICLE_NO_OR_TRANSPORTATION_DOCUMENT_NO_WITH_DOCUMENT_DATE_IS_NOT_PROPER_ACCORDING_TO_TRANSPORTATION_MODE As String = ""


        Dim _2_7_SPECIAL_CHARACTERS_ARE_NOT_ALLOWED_IN_PARTY_NAME As String = ""
        Dim _2_8_SPECIAL_CHARACTERS_ARE_NOT_ALLOWED_IN_PRODUCT_NAME As String = ""
        Dim _2_9_MANDATORY_FIELDS_ARE_BALNK_FOR_UNREGISTER_PARTY As String = ""
        Dim _1_24_MANDATORY_FIELDS_ARE_BALNK_FOR_UNREGISTER_SUPPLIER As String = ""


        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing
        ' Last_Col_SLno is the serial of the last base check (22). The optional serials start
        ' right after it.
        Dim Last_Col_SLno As Integer = 0
        ' col_val serves as the running serial when titles are built. When the picker grid is
        ' read, col_val - 1 is the row index, so serial n sits at row n - 1.
        Dim col_val As Integer = 0


        ' Only the interactive path shows the tax prompt, the validate question and the picker.
        ' The bgworkr branch at the end presets every title instead.
        If bgworkr = False Then

            ' Regular and bold Consolas fonts for the main and sub text of the custom message
            ' boxes below.
            Dim TxtstyleFORCOLOR As New Font("Consolas", 13.0!, FontStyle.Regular)
            Dim txtstylejk As New TextStylejk
            Dim TxtstyleFORCOLOR_SUB As New Font("Consolas", 13.0!, FontStyle.Bold)
            Dim txtstylejk_SUB As New TextStylejk

            ' The tax check runs over the cdt1 to cdt2 range on gcn2, limited by bill_no. A True
            ' result skips the warning entirely.
            tst_radio = MRV_ValidationOfTaxTable(cdt1, cdt2, gcn2, frm2, bill_no)
            If tst_radio = True Then

            Else
                ' Main text is white and sub text is dark red, both top-left aligned, for the tax
                ' warning box only.
                txtstylejk.Font = TxtstyleFORCOLOR
                txtstylejk.ForColor = Color.White
                txtstylejk.TextAlign = System.Drawing.ContentAlignment.TopLeft
                txtstylejk_SUB.Font = TxtstyleFORCOLOR_SUB
                txtstylejk_SUB.ForColor = Color.DarkRed
                txtstylejk_SUB.TextAlign = System.Drawing.ContentAlignment.TopLeft

                Dim mymsg As String = ""
                ' Each line is indented by six spaces and ended with vbCrLf, so the box shows four
                ' separate left-indented lines.
                mymsg = Space(6) & "Tax Is Not Prepared Correctly On Your Data. " & vbCrLf
                mymsg = mymsg & Space(6) & "It Is Compulsory To Prepare It Properly. " & vbCrLf
                mymsg = mymsg & Space(6) & "Otherwise, Gst Reports Will Be Not Appropriate." & vbCrLf
                mymsg = mymsg & Space(6) & "Do You Want To Continue?"

                ' The buttons come from the comma list "&Exit,&Continue Anyway". The code treats 1
                ' as Exit and 2 as Continue, the same order that the Select below relies on. The
                ' fourth argument gives the menu path shown as the sub text.
                Dim retn As Integer = ShowCustomeMsgBoxJK(mymsg, "&Exit,&Continue Anyway", "Tax Not Prepared", "Follow The Steps Below To Prepare Tax:" & vbCrLf & "Utility->Data Maintainance Manager->Maintainance&&Refresh Database->" & vbCrLf & "Data Maintainance->Tax Account Preparation.", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgWarning, 30, txtstylejk, txtstylejk_SUB, Nothing)
                If retn = 1 Then
                    ' This is the only string the function returns. The caller can tell it apart
                    ' from every other outcome, which all return Nothing.
                    Return "EXITPMS"
                End If

            End If

            ' The report and the label use dt1 and dt2, copied from cdt1 and cdt2 on each path
            ' that reaches them.
            dt1 = cdt1
            dt2 = cdt2

            ' The question appears only when gstinout is True and SkipValidateQuestion is False.
            ' Passing SkipValidateQuestion True goes straight to running every check.
            If gstinout And SkipValidateQuestion = False Then

                txtstylejk.Font = TxtstyleFORCOLOR
                txtstylejk.ForColor = Color.White
                txtstylejk.TextAlign = System.Drawing.ContentAlignment.TopLeft
                Dim mymsg As String = ""
                mymsg = Space(6) & "For Data Accuracy It Is Compulsory To " & vbCrLf
                mymsg = mymsg & Space(6) & "Validate The Report!! " & vbCrLf
                mymsg = mymsg & Space(6) & "Do You Want To Validate The Report?"

                ' Picking Validate (1) does nothing here and falls through. Because gstinout is
                ' True, control then reaches the Else below, which presets all titles without a
                ' picker.
                Select Case ShowCustomeMsgBoxJK(mymsg, "&Validate,&Continue Anyway", "Data Validation!!", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgWarning, 30, txtstylejk, Nothing, Nothing)
                    Case 1


                    ' Choosing Continue Anyway sets gbool and leaves without running the report or
                    ' touching ZENMEVEX_SPD.
                    Case 2
                        gbool = True
                        Exit Function
                End Select
            End If

            ' The picker is shown only for an interactive call with gstinout False. Otherwise
            ' every title is preset.
            If gstinout = False Then
                ' The titles here must match the preset titles further down word for word. The
                ' grid reads below map row i to serial i + 1 for rows 0 to 21.
                Validate = "|SL|1. LIST OF PARTY HAVING WRONG GST NO,2. LIST Of SUPPLIER HAVING WRONG GST NO,3. LIST OF PRODUCT WHICH HSN CODE IS NOT DEFINED,4. REPORT FOR CREDIT/DEBIT WHOSE POSTINGINACCOUNT IS FALSE,5. REPORT  OF PRODUCT HAVING WRONG TAXPLAN IN RESPECT OF EXEMPTED/NIL/ZERO RATED PRODUCT,6. REPORT  OF PRODUCT HAVING WRONG TAXPLAN IN RESPECT OF GST APPLICABLE PRODUCT,7. PARTY BILL WISE REPORT FOR WRONG TAX APPLIED ON PARTY ACCORDING TO ITS STATE,8. LIST OF PARTY WHOSE PLACE OF SUPPLY IS NOT DEFINED,9. LIST OF SUPPLIER WHOSE PLACE OF SUPPLY IS NOT DEFINED,10. LIST OF INVALID INVOICES DEFINED FOR BILL,11. LIST OF INVALID TAXPLAN USED IN BILL,12. LIST OF PRODUCT WHOSE UNIT QUANTITY CODE(UQC) IS NOT DEFINED,13. LIST OF TAX USED IN INVOICE BUT NOT ADDED TO TAX STRUCTURE MASTER,14. LIST OF CREDIT NOTES WHICH CONTAINS MULTIPLE INVOICES,15. LIST OF CREDIT NOTES WHICH RETURN INVOICE NO IS NOT MENTIONED,16. LIST OF PRODUCT HAVING WRONG HSN(HARMONIZED SYSTEM NOMENCLATURE),17. LIST OF DEBIT NOTES HAVING TAX FOR UNREGISTERED PARTY,18. LIST OF PRODUCTS WHOSE INPUT TAX CREDIT(ITC) CAN'T BE AVAILED,19. LIST OF INVOICES CONTANING BOTH ITC ELIGIBLE AND NON-ELIGIBLE PRODUCTS,20. LIST OF PARTY WHOSE ADDRESS OR CITY OR PHONE OR STATE OR PINCODE IS NOT DEFINED,21. LIST OF SUPPLIER WHOSE STATE OR PINCODE IS NOT DEFINED,22. COMPANY INFORMATION IS NOT CORRECT"
                einvoice_condt = ""
                ' The first optional serial is 23 (Last_Col_SLno + 1).
                Last_Col_SLno = 22
                col_val = Last_Col_SLno + 1
                ' Without EINVCETYPE no optional titles for 23 to 27 are added, and dtMn is not
                ' touched.
                If EINVCETYPE Then

                    ' With dtMn row 9 at "Yes", col_val 23 numbers three titles 23, 24 and 25 in
                    ' that order.
                    If dtMn.Rows(9).Item(1) = "Yes" Then
                        If einvoice_condt = "" Then
                            einvoice_condt = "," & col_val & ". VEHICLE NO IS NOT IN CORRECT FORMAT," & col_val + 1 & ". BILL NO AND TRANSPORTATION DATE IS DIFFERENT," & col_val + 2 & ". TRANSPORTER NAME OR TRANSPORTATION ID OR TRANSPORTATION MODE OR TRANSPORTATION NO OR DISTANCE IS NOT DEFINED"
                        Else
                            einvoice_condt = einvoice_condt & "," & col_val & ". VEHICLE NO IS NOT IN CORRECT FORMAT," & col_val + 1 & ". BILL NO AND TRANSPORTATION DATE IS DIFFERENT," & col_val + 2 & ". TRANSPORTER NAME OR TRANSPORTATION ID OR TRANSPORTATION MODE OR TRANSPORTATION NO OR DISTANCE IS NOT DEFINED"
                        End If
                    End If
                    ' col_val is reset to a fixed 25, so the bar code title is always serial 26
                    ' (25 + 1), even when serials 23 to 25 were not added.
                    col_val = 25
                    ' dtMn row 5 at "Yes" adds serial 26. For example, with only this row at
                    ' "Yes", einvoice_condt becomes ",26. LIST OF PRODUCT WHOSE BAR CODE IS NOT
                    ' PROPER".
                    If dtMn.Rows(5).Item(1) = "Yes" Then
                        If einvoice_condt = "" Then
                            einvoice_condt = "," & col_val + 1 & ". LIST OF PRODUCT WHOSE BAR CODE IS NOT PROPER"
                        Else
                            einvoice_condt = einvoice_condt & "," & col_val + 1 & ". LIST OF PRODUCT WHOSE BAR CODE IS NOT PROPER"
                        End If
                    End If
                    ' Fixed at 26, so the batch title is always serial 27.
                    col_val = 26

                    If dtMn.Rows(7).Item(1) = "Yes" Then
                        If einvoice_condt = "" Then
                            einvoice_condt = "," & col_val + 1 & ". LIST OF PRODUCT WHOSE BATCH IS NOT PROPER"
                        Else
                            einvoice_condt = einvoice_condt & "," & col_val + 1 & ". LIST OF PRODUCT WHOSE BATCH IS NOT PROPER"
                        End If
                    End If


                    ' The optional titles are appended after serial 22 in ascending serial order.
                    ' With rows 9, 5 and 7 all at "Yes", the list runs 1 to 27 without gaps.
                    Validate = Validate & einvoice_condt

                End If

                ' Serial 28 is always offered, with or without EINVCETYPE.
                Validate = Validate & ",28. LIST OF PRODUCT HAVING HSN WITH MULTI RATES"
                ' Serials 29 to 33 are offered only under EINVCETYPE and do not depend on dtMn.
                If EINVCETYPE Then
                    Validate = Validate & ",29. VEHICLE NO OR (TRANSPORTATION DOCUMENT NO AND DATE) IS NOT PROPER ACCORDING TO TRANSPORTATION MODE"
                    Validate = Validate & ",30. SPECIAL CHARACTERS ARE NOT ALLOWED IN PARTY NAME"
                    Validate = Validate & ",31. SPECIAL CHARACTERS ARE NOT ALLOWED IN PRODUCT NAME"
                    Validate = Validate & ",32. MANDATORY FIELDS ARE BLANK FOR UNREGISTER PARTY"
                    Validate = Validate & ",33. MANDATORY FIELDS ARE BLANK FOR UNREGISTER SUPPLIER"
                End If

                Dim DEST As String = ""

                ' Shows the picker built from Validate on gcn2. Afterwards its grid holds one row
                ' per title, with the tick in cell 0 and the title text in cell 1.
                Call JK_LoadCusparty(Validate, 1, "SELECT TYPE", "1000", "1", 1, gcn2, 1, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' Closing the picker ends the function before ZENMEVEX_SPD is cleared. Whatever an
                ' earlier run left there stays, and the report is not called.
                If JK_FrmCusparty.JK_Close Then
                    Exit Function
                End If
                rcnt = 0
                ' A ticked row copies its cell text, serial prefix included, into the matching
                ' title variable. For example, ticking row 0 stores "1. LIST OF PARTY HAVING WRONG
                ' GST NO". An unticked row keeps the empty string.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    _1_1_LIST_OF_PARTY_HAVING_WRONG_GST_NO = JK_FrmCusparty.DataGridView1.Rows(0).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    _1_2_LIST_Of_SUPPLIER_HAVING_WRONG_GST_NO = JK_FrmCusparty.DataGridView1.Rows(1).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                    _1_3_LIST_OF_PRODUCT_WHICH_HSN_CODE_IS_NOT_DEFINED = JK_FrmCusparty.DataGridView1.Rows(2).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(3).Cells(0).Value = True Then
                    _1_4_REPORT_FOR_CREDIT_DEBIT_WHOSE_POSTINGINACCOUNT_IS_FALSE = JK_FrmCusparty.DataGridView1.Rows(3).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(4).Cells(0).Value = True Then
                    _1_5_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_EXEMPTED_NIL__ZERO_RATED_PRODUCT = JK_FrmCusparty.DataGridView1.Rows(4).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(5).Cells(0).Value = True Then
                    _1_6_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_GST_APPLICABLE_PRODUCT = JK_FrmCusparty.DataGridView1.Rows(5).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(6).Cells(0).Value = True Then
                    _1_7_PARTY_BILL_WISE_REPORT_FOR_WRONG_TAX_APPLIED_ON_PARTY_ACCORDING_TO_ITS_STATE = JK_FrmCusparty.DataGridView1.Rows(6).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(7).Cells(0).Value = True Then
                    _1_8_LIST_OF_PARTY_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED = JK_FrmCusparty.DataGridView1.Rows(7).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(8).Cells(0).Value = True Then
                    _1_9_LIST_OF_SUPPLIER_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED = JK_FrmCusparty.DataGridView1.Rows(8).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(9).Cells(0).Value = True Then
                    _1_10_LIST_OF_INVALID_INVOICES_DEFINED_FOR_BILL = JK_FrmCusparty.DataGridView1.Rows(9).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(10).Cells(0).Value = True Then
                    _1_11_LIST_OF_INVALID_TAXPLAN_USED_IN_BILL = JK_FrmCusparty.DataGridView1.Rows(10).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(11).Cells(0).Value = True Then
                    _1_12_LIST_OF_PRODUCT_WHOSE_UNIT_QUANTITY_CODE__UQC__IS_NOT_DEFINED = JK_FrmCusparty.DataGridView1.Rows(11).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(12).Cells(0).Value = True Then
                    _1_13_LIST_OF_TAX_USED_IN_INVOICE_BUT_NOT_ADDED_TO_TAX_STRUCTURE_MASTER = JK_FrmCusparty.DataGridView1.Rows(12).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(13).Cells(0).Value = True Then
                    _1_14_LIST_OF_CREDIT_NOTES_WHICH_CONTAINS_MULTIPLE_INVOICES = JK_FrmCusparty.DataGridView1.Rows(13).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(14).Cells(0).Value = True Then
                    _1_15_LIST_OF_CREDIT_NOTES_WHICH_RETURN_INVOICE_NO_IS_NOT_MENTIONED = JK_FrmCusparty.DataGridView1.Rows(14).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(15).Cells(0).Value = True Then
                    _1_16_LIST_OF_PRODUCT_HAVING_WRONG_HSN_HARMONIZED_SYSTEM_NOMENCLATURE = JK_FrmCusparty.DataGridView1.Rows(15).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(16).Cells(0).Value = True Then
                    _1_17_LIST_OF_DEBIT_NOTES_HAVING_TAX_FOR_UNREGISTERED_PARTY = JK_FrmCusparty.DataGridView1.Rows(16).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(17).Cells(0).Value = True Then
                    _1_18_LIST_OF_PRODUCTS_WHOSE_INPUT_TAX_CREDIT_ITC_CANT_BE_AVAILED = JK_FrmCusparty.DataGridView1.Rows(17).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(18).Cells(0).Value = True Then
                    _1_19_LIST_OF_INVOICES_CONTANING_BOTH_ITC_ELIGIBLE_AND_NON_ELIGIBLE_PRODUCTS = JK_FrmCusparty.DataGridView1.Rows(18).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(19).Cells(0).Value = True Then
                    _1_20_LIST_OF_PARTY_WHOSE_ADDRESS_OR_CITY_OR_PHONE_OR_STATE_OR_PINCODE_IS_NOT_DEFINED = JK_FrmCusparty.DataGridView1.Rows(19).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(20).Cells(0).Value = True Then
                    _1_21_LIST_OF_SUPPLIER_WHOSE_STATE_OR_PINCODE_IS_NOT_DEFINED = JK_FrmCusparty.DataGridView1.Rows(20).Cells(1).Value
                End If
                If JK_FrmCusparty.DataGridView1.Rows(21).Cells(0).Value = True Then
                    _1_22_COMPANY_INFORMATION_IS_NOT_CORRECT = JK_FrmCusparty.DataGridView1.Rows(21).Cells(1).Value
                End If

                ' col_val restarts at 23 so that the reads below walk the same serials that were
                ' used to build the list.
                Last_Col_SLno = 22
                col_val = Last_Col_SLno + 1

                If EINVCETYPE Then

                    ' Under the same dtMn row 9 test that added them, grid rows 22, 23 and 24 are
                    ' read for serials 23, 24 and 25 into the key 23, 24 and 25 variables.
                    If dtMn.Rows(9).Item(1) = "Yes" Then
                        If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                            _2_3_LIST_OF_PRODUCT_HAVING_VEHICLE_NO_DIFFERENT_WITH_TRANSPORTATION_DATE_WITH_SAME_BILL_NO = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                        End If
                        col_val = col_val + 1
                        If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                            _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                        End If
                        col_val = col_val + 1
                        If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                            _2_5_LIST_OF_BILL_ALL_PRODUCT_BATCHCODES_ARE_SAME = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                        End If
                    End If

                    ' The bar code check, serial 26, is read from row index 25 into the key-26
                    ' variable when dtMn row 5 is "Yes".
                    col_val = 26
                    If dtMn.Rows(5).Item(1) = "Yes" Then
                        If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                            _1_23_LIST_OF_PRODUCT_HAVING_WRONG_HSN = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                        End If

                    End If


                    ' The batch check, serial 27, is read from row index 26 into the key-27
                    ' variable when dtMn row 7 is "Yes".
                    col_val = 27
                    If dtMn.Rows(7).Item(1) = "Yes" Then
                        If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                            _2_6_LIST_OF_TRASPORTER_NAME_IS_EMPTY = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                        End If

                    End If
                End If
                ' Serial 28 is read on every picker run, matching the title that is always
                ' appended to Validate. Without the e-invoice titles it is not at row 27, so its
                ' row is looked up by its serial.
                col_val = 1 + JK_FrmCusparty.DataGridView1.Rows.Cast(Of DataGridViewRow).ToList.FindIndex(Function(r) CStr(r.Cells(1).Value).StartsWith("28."))
                ' A tick on serial 28 fills the key-28 variable.
                If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                    _2_4_LIST_OF_TRASPORTATION_ID_IS_EMPTY = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                End If

                ' Under EINVCETYPE, serials 29 to 32 are read from rows 28 to 31 into the
                ' variables for keys 29 to 32, in that order.
                If EINVCETYPE Then
                    col_val = 29
                    If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                        _2_5_LIST_OF_TRASPORTATION_MODE_IS_EMPTY = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                    End If
                    col_val = 30
                    If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                        _2_5_LIST_OF_TRASPORTATION_DISTANCE_IS_EMPTY = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                    End If
                    col_val = 31
                    If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                        _2_2_LIST_OF_TRASPORTATION_NO_IS_EMPTY = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                    End If
                    col_val = 32
                    If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                        _2_1_VEHICLE_NO_OR_TRANSPORTATION_DOCUMENT_NO_WITH_DOCUMENT_DATE_IS_NOT_PROPER_ACCORDING_TO_TRANSPORTATION_MODE = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                    End If

                    col_val = 33
                    If JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(0).Value = True Then
                        _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME = JK_FrmCusparty.DataGridView1.Rows(col_val - 1).Cells(1).Value
                    End If
                End If


                ' The form is closed only after every grid read, because all of those reads go
                ' through its DataGridView1.
                JK_FrmCusparty.Close()

            Else
                ' Reached when the user chose Validate or SkipValidateQuestion was True. Every
                ' offered check is preset as chosen, so no picker appears.
                dt1 = cdt1
                dt2 = cdt2


                ' These titles repeat the picker list exactly. The report therefore receives the
                ' same values whether a check was ticked or preset.
                _1_1_LIST_OF_PARTY_HAVING_WRONG_GST_NO = "1. LIST OF PARTY HAVING WRONG GST NO"
                _1_2_LIST_Of_SUPPLIER_HAVING_WRONG_GST_NO = "2. LIST Of SUPPLIER HAVING WRONG GST NO"
                _1_3_LIST_OF_PRODUCT_WHICH_HSN_CODE_IS_NOT_DEFINED = "3. LIST OF PRODUCT WHICH HSN CODE IS NOT DEFINED"
                _1_4_REPORT_FOR_CREDIT_DEBIT_WHOSE_POSTINGINACCOUNT_IS_FALSE = "4. REPORT FOR CREDIT/DEBIT WHOSE POSTINGINACCOUNT IS FALSE"
                _1_5_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_EXEMPTED_NIL__ZERO_RATED_PRODUCT = "5. REPORT  OF PRODUCT HAVING WRONG TAXPLAN IN RESPECT OF EXEMPTED/NIL/ZERO RATED PRODUCT"
                _1_6_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_GST_APPLICABLE_PRODUCT = "6. REPORT  OF PRODUCT HAVING WRONG TAXPLAN IN RESPECT OF GST APPLICABLE PRODUCT"
                _1_7_PARTY_BILL_WISE_REPORT_FOR_WRONG_TAX_APPLIED_ON_PARTY_ACCORDING_TO_ITS_STATE = "7. PARTY BILL WISE REPORT FOR WRONG TAX APPLIED ON PARTY ACCORDING TO ITS STATE"
                _1_8_LIST_OF_PARTY_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED = "8. LIST OF PARTY WHOSE PLACE OF SUPPLY IS NOT DEFINED"
                _1_9_LIST_OF_SUPPLIER_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED = "9. LIST OF SUPPLIER WHOSE PLACE OF SUPPLY IS NOT DEFINED"
                _1_10_LIST_OF_INVALID_INVOICES_DEFINED_FOR_BILL = "10. LIST OF INVALID INVOICES DEFINED FOR BILL"
                _1_11_LIST_OF_INVALID_TAXPLAN_USED_IN_BILL = "11. LIST OF INVALID TAXPLAN USED IN BILL"
                _1_12_LIST_OF_PRODUCT_WHOSE_UNIT_QUANTITY_CODE__UQC__IS_NOT_DEFINED = "12. LIST OF PRODUCT WHOSE UNIT QUANTITY CODE(UQC) IS NOT DEFINED"
                _1_13_LIST_OF_TAX_USED_IN_INVOICE_BUT_NOT_ADDED_TO_TAX_STRUCTURE_MASTER = "13. LIST OF TAX USED IN INVOICE BUT NOT ADDED TO TAX STRUCTURE MASTER"
                _1_14_LIST_OF_CREDIT_NOTES_WHICH_CONTAINS_MULTIPLE_INVOICES = "14. LIST OF CREDIT NOTES WHICH CONTAINS MULTIPLE INVOICES"
                _1_15_LIST_OF_CREDIT_NOTES_WHICH_RETURN_INVOICE_NO_IS_NOT_MENTIONED = "15. LIST OF CREDIT NOTES WHICH RETURN INVOICE NO IS NOT MENTIONED"
                _1_16_LIST_OF_PRODUCT_HAVING_WRONG_HSN_HARMONIZED_SYSTEM_NOMENCLATURE = "16. LIST OF PRODUCT HAVING WRONG HSN(HARMONIZED SYSTEM NOMENCLATURE)"
                _1_17_LIST_OF_DEBIT_NOTES_HAVING_TAX_FOR_UNREGISTERED_PARTY = "17. LIST OF DEBIT NOTES HAVING TAX FOR UNREGISTERED PARTY"
                _1_18_LIST_OF_PRODUCTS_WHOSE_INPUT_TAX_CREDIT_ITC_CANT_BE_AVAILED = "18. LIST OF PRODUCTS WHOSE INPUT TAX CREDIT(ITC) CAN'T BE AVAILED"
                _1_19_LIST_OF_INVOICES_CONTANING_BOTH_ITC_ELIGIBLE_AND_NON_ELIGIBLE_PRODUCTS = "19. LIST OF INVOICES CONTANING BOTH ITC ELIGIBLE AND NON-ELIGIBLE PRODUCTS"
                _1_20_LIST_OF_PARTY_WHOSE_ADDRESS_OR_CITY_OR_PHONE_OR_STATE_OR_PINCODE_IS_NOT_DEFINED = "20. LIST OF PARTY WHOSE ADDRESS OR CITY OR PHONE OR STATE OR PINCODE IS NOT DEFINED"
                _1_21_LIST_OF_SUPPLIER_WHOSE_STATE_OR_PINCODE_IS_NOT_DEFINED = "21. LIST OF SUPPLIER WHOSE STATE OR PINCODE IS NOT DEFINED"
                _1_22_COMPANY_INFORMATION_IS_NOT_CORRECT = "22. COMPANY INFORMATION IS NOT CORRECT"

                ' The numbering follows the picker build: col_val starts at 23.
                Last_Col_SLno = 22
                col_val = Last_Col_SLno + 1
                If EINVCETYPE Then

                    If dtMn.Rows(9).Item(1) = "Yes" Then
                        ' Worked through: col_val 23 gives "23. VEHICLE NO…", then 24 gives "24.
                        ' BILL NO…", then 25 gives "25. TRANSPORTER NAME…".
                        _2_3_LIST_OF_PRODUCT_HAVING_VEHICLE_NO_DIFFERENT_WITH_TRANSPORTATION_DATE_WITH_SAME_BILL_NO = col_val & ". VEHICLE NO IS NOT IN CORRECT FORMAT"
                        col_val = col_val + 1
                        _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME = col_val & ". BILL NO AND TRANSPORTATION DATE IS DIFFERENT"
                        col_val = col_val + 1
                        _2_5_LIST_OF_BILL_ALL_PRODUCT_BATCHCODES_ARE_SAME = col_val & ". TRANSPORTER NAME OR TRANSPORTATION ID OR TRANSPORTATION MODE OR TRANSPORTATION NO OR DISTANCE IS NOT DEFINED"
                    End If

                    ' As in the picker list, the bar code check is serial 26 and the batch check
                    ' is serial 27, whatever row 9 held.
                    col_val = 26
                    If dtMn.Rows(5).Item(1) = "Yes" Then
                        _1_23_LIST_OF_PRODUCT_HAVING_WRONG_HSN = col_val & ". LIST OF PRODUCT WHOSE BAR CODE IS NOT PROPER"
                    End If

                    col_val = 27
                    If dtMn.Rows(7).Item(1) = "Yes" Then
                        _2_6_LIST_OF_TRASPORTER_NAME_IS_EMPTY = col_val & ". LIST OF PRODUCT WHOSE BATCH IS NOT PROPER"
                    End If

                End If

                ' Serial 28 is always preset. The picker path sets it only when ticked.
                _2_4_LIST_OF_TRASPORTATION_ID_IS_EMPTY = "28. LIST OF PRODUCT HAVING HSN WITH MULTI RATES"


                ' Serials 29 to 33 are preset only under EINVCETYPE, matching the picker list.
                If EINVCETYPE Then
                    _2_5_LIST_OF_TRASPORTATION_MODE_IS_EMPTY = "29. VEHICLE NO OR (TRANSPORTATION DOCUMENT NO AND DATE) IS NOT PROPER ACCORDING TO TRANSPORTATION MODE"
                    _2_5_LIST_OF_TRASPORTATION_DISTANCE_IS_EMPTY = "30. SPECIAL CHARACTERS ARE NOT ALLOWED IN PARTY NAME"
                    _2_2_LIST_OF_TRASPORTATION_NO_IS_EMPTY = "31. SPECIAL CHARACTERS ARE NOT ALLOWED IN PRODUCT NAME"
                    _2_1_VEHICLE_NO_OR_TRANSPORTATION_DOCUMENT_NO_WITH_DOCUMENT_DATE_IS_NOT_PROPER_ACCORDING_TO_TRANSPORTATION_MODE = "32. MANDATORY FIELDS ARE BLANK FOR UNREGISTER PARTY"
                    _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME = "33. MANDATORY FIELDS ARE BLANK FOR UNREGISTER SUPPLIER"

                End If
            End If

        Else

            ' Background path: no message box, no picker, and no MRV_ValidationOfTaxTable call.
            ' The titles are preset in the same way as the gstinout path above.
            dt1 = cdt1
            dt2 = cdt2

            ' The same title text as the picker, so a background run fills ZENMEVEX_SPD just as a
            ' full interactive selection would.
            _1_1_LIST_OF_PARTY_HAVING_WRONG_GST_NO = "1. LIST OF PARTY HAVING WRONG GST NO"
            _1_2_LIST_Of_SUPPLIER_HAVING_WRONG_GST_NO = "2. LIST Of SUPPLIER HAVING WRONG GST NO"
            _1_3_LIST_OF_PRODUCT_WHICH_HSN_CODE_IS_NOT_DEFINED = "3. LIST OF PRODUCT WHICH HSN CODE IS NOT DEFINED"
            _1_4_REPORT_FOR_CREDIT_DEBIT_WHOSE_POSTINGINACCOUNT_IS_FALSE = "4. REPORT FOR CREDIT/DEBIT WHOSE POSTINGINACCOUNT IS FALSE"
            _1_5_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_EXEMPTED_NIL__ZERO_RATED_PRODUCT = "5. REPORT  OF PRODUCT HAVING WRONG TAXPLAN IN RESPECT OF EXEMPTED/NIL/ZERO RATED PRODUCT"
            _1_6_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_GST_APPLICABLE_PRODUCT = "6. REPORT  OF PRODUCT HAVING WRONG TAXPLAN IN RESPECT OF GST APPLICABLE PRODUCT"
            _1_7_PARTY_BILL_WISE_REPORT_FOR_WRONG_TAX_APPLIED_ON_PARTY_ACCORDING_TO_ITS_STATE = "7. PARTY BILL WISE REPORT FOR WRONG TAX APPLIED ON PARTY ACCORDING TO ITS STATE"
            _1_8_LIST_OF_PARTY_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED = "8. LIST OF PARTY WHOSE PLACE OF SUPPLY IS NOT DEFINED"
            _1_9_LIST_OF_SUPPLIER_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED = "9. LIST OF SUPPLIER WHOSE PLACE OF SUPPLY IS NOT DEFINED"
            _1_10_LIST_OF_INVALID_INVOICES_DEFINED_FOR_BILL = "10. LIST OF INVALID INVOICES DEFINED FOR BILL"
            _1_11_LIST_OF_INVALID_TAXPLAN_USED_IN_BILL = "11. LIST OF INVALID TAXPLAN USED IN BILL"
            _1_12_LIST_OF_PRODUCT_WHOSE_UNIT_QUANTITY_CODE__UQC__IS_NOT_DEFINED = "12. LIST OF PRODUCT WHOSE UNIT QUANTITY CODE(UQC) IS NOT DEFINED"
            _1_13_LIST_OF_TAX_USED_IN_INVOICE_BUT_NOT_ADDED_TO_TAX_STRUCTURE_MASTER = "13. LIST OF TAX USED IN INVOICE BUT NOT ADDED TO TAX STRUCTURE MASTER"
            _1_14_LIST_OF_CREDIT_NOTES_WHICH_CONTAINS_MULTIPLE_INVOICES = "14. LIST OF CREDIT NOTES WHICH CONTAINS MULTIPLE INVOICES"
            _1_15_LIST_OF_CREDIT_NOTES_WHICH_RETURN_INVOICE_NO_IS_NOT_MENTIONED = "15. LIST OF CREDIT NOTES WHICH RETURN INVOICE NO IS NOT MENTIONED"
            _1_16_LIST_OF_PRODUCT_HAVING_WRONG_HSN_HARMONIZED_SYSTEM_NOMENCLATURE = "16. LIST OF PRODUCT HAVING WRONG HSN(HARMONIZED SYSTEM NOMENCLATURE)"
            _1_17_LIST_OF_DEBIT_NOTES_HAVING_TAX_FOR_UNREGISTERED_PARTY = "17. LIST OF DEBIT NOTES HAVING TAX FOR UNREGISTERED PARTY"
            _1_18_LIST_OF_PRODUCTS_WHOSE_INPUT_TAX_CREDIT_ITC_CANT_BE_AVAILED = "18. LIST OF PRODUCTS WHOSE INPUT TAX CREDIT(ITC) CAN'T BE AVAILED"
            _1_19_LIST_OF_INVOICES_CONTANING_BOTH_ITC_ELIGIBLE_AND_NON_ELIGIBLE_PRODUCTS = "19. LIST OF INVOICES CONTANING BOTH ITC ELIGIBLE AND NON-ELIGIBLE PRODUCTS"
            _1_20_LIST_OF_PARTY_WHOSE_ADDRESS_OR_CITY_OR_PHONE_OR_STATE_OR_PINCODE_IS_NOT_DEFINED = "20. LIST OF PARTY WHOSE ADDRESS OR CITY OR PHONE OR STATE OR PINCODE IS NOT DEFINED"
            _1_21_LIST_OF_SUPPLIER_WHOSE_STATE_OR_PINCODE_IS_NOT_DEFINED = "21. LIST OF SUPPLIER WHOSE STATE OR PINCODE IS NOT DEFINED"
            _1_22_COMPANY_INFORMATION_IS_NOT_CORRECT = "22. COMPANY INFORMATION IS NOT CORRECT"

            ' Serial numbering restarts at 23 for the optional checks, as in the other two
            ' branches.
            Last_Col_SLno = 22
            col_val = Last_Col_SLno + 1
            If EINVCETYPE Then

                ' Under dtMn row 9 at "Yes", serials 23, 24 and 25 are built from col_val as it
                ' steps up by one.
                If dtMn.Rows(9).Item(1) = "Yes" Then
                    _2_3_LIST_OF_PRODUCT_HAVING_VEHICLE_NO_DIFFERENT_WITH_TRANSPORTATION_DATE_WITH_SAME_BILL_NO = col_val & ". VEHICLE NO IS NOT IN CORRECT FORMAT"
                    col_val = col_val + 1
                    _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME = col_val & ". BILL NO AND TRANSPORTATION DATE IS DIFFERENT"
                    col_val = col_val + 1
                    _2_5_LIST_OF_BILL_ALL_PRODUCT_BATCHCODES_ARE_SAME = col_val & ". TRANSPORTER NAME OR TRANSPORTATION ID OR TRANSPORTATION MODE OR TRANSPORTATION NO OR DISTANCE IS NOT DEFINED"
                End If

                ' Fixed serials 26 and 27, tied to dtMn rows 5 and 7.
                col_val = 26
                If dtMn.Rows(5).Item(1) = "Yes" Then
                    _1_23_LIST_OF_PRODUCT_HAVING_WRONG_HSN = col_val & ". LIST OF PRODUCT WHOSE BAR CODE IS NOT PROPER"
                End If
                col_val = 27
                If dtMn.Rows(7).Item(1) = "Yes" Then
                    _2_6_LIST_OF_TRASPORTER_NAME_IS_EMPTY = col_val & ". LIST OF PRODUCT WHOSE BATCH IS NOT PROPER"
                End If
            End If

            ' Serial 28 is always preset on the background path.
            _2_4_LIST_OF_TRASPORTATION_ID_IS_EMPTY = "28. LIST OF PRODUCT HAVING HSN WITH MULTI RATES"


            ' Serials 29 to 33 only under EINVCETYPE.
            If EINVCETYPE Then
                _2_5_LIST_OF_TRASPORTATION_MODE_IS_EMPTY = "29. VEHICLE NO OR (TRANSPORTATION DOCUMENT NO AND DATE) IS NOT PROPER ACCORDING TO TRANSPORTATION MODE"
                _2_5_LIST_OF_TRASPORTATION_DISTANCE_IS_EMPTY = "30. SPECIAL CHARACTERS ARE NOT ALLOWED IN PARTY NAME"
                _2_2_LIST_OF_TRASPORTATION_NO_IS_EMPTY = "31. SPECIAL CHARACTERS ARE NOT ALLOWED IN PRODUCT NAME"
                _2_1_VEHICLE_NO_OR_TRANSPORTATION_DOCUMENT_NO_WITH_DOCUMENT_DATE_IS_NOT_PROPER_ACCORDING_TO_TRANSPORTATION_MODE = "32. MANDATORY FIELDS ARE BLANK FOR UNREGISTER PARTY"
                _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME = "33. MANDATORY FIELDS ARE BLANK FOR UNREGISTER SUPPLIER"

            End If

        End If
        ' ZENMEVEX_SPD is cleared so that nothing from an earlier run is left. Keys "1" to "40" are
        ' then always added, in order, whatever was chosen. A check that was not chosen gets an
        ' empty title.
        Call ZENMEVEX_SPD.Clear()
        Call ZENMEVEX_SPD.Add("1", _1_1_LIST_OF_PARTY_HAVING_WRONG_GST_NO)
        Call ZENMEVEX_SPD.Add("2", _1_2_LIST_Of_SUPPLIER_HAVING_WRONG_GST_NO)
        Call ZENMEVEX_SPD.Add("3", _1_3_LIST_OF_PRODUCT_WHICH_HSN_CODE_IS_NOT_DEFINED)
        Call ZENMEVEX_SPD.Add("4", _1_4_REPORT_FOR_CREDIT_DEBIT_WHOSE_POSTINGINACCOUNT_IS_FALSE)
        Call ZENMEVEX_SPD.Add("5", _1_5_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_EXEMPTED_NIL__ZERO_RATED_PRODUCT)
        Call ZENMEVEX_SPD.Add("6", _1_6_REPORT_OF_PRODUCT_HAVING_WRONG_TAXPLAN_IN_RESPECT_OF_GST_APPLICABLE_PRODUCT)
        Call ZENMEVEX_SPD.Add("7", _1_7_PARTY_BILL_WISE_REPORT_FOR_WRONG_TAX_APPLIED_ON_PARTY_ACCORDING_TO_ITS_STATE)
        Call ZENMEVEX_SPD.Add("8", _1_8_LIST_OF_PARTY_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED)
        Call ZENMEVEX_SPD.Add("9", _1_9_LIST_OF_SUPPLIER_WHOSE_PLACE_OF_SUPPLY_IS_NOT_DEFINED)
        Call ZENMEVEX_SPD.Add("10", _1_10_LIST_OF_INVALID_INVOICES_DEFINED_FOR_BILL)
        Call ZENMEVEX_SPD.Add("11", _1_11_LIST_OF_INVALID_TAXPLAN_USED_IN_BILL)
        Call ZENMEVEX_SPD.Add("12", _1_12_LIST_OF_PRODUCT_WHOSE_UNIT_QUANTITY_CODE__UQC__IS_NOT_DEFINED)
        Call ZENMEVEX_SPD.Add("13", _1_13_LIST_OF_TAX_USED_IN_INVOICE_BUT_NOT_ADDED_TO_TAX_STRUCTURE_MASTER)
        Call ZENMEVEX_SPD.Add("14", _1_14_LIST_OF_CREDIT_NOTES_WHICH_CONTAINS_MULTIPLE_INVOICES)
        Call ZENMEVEX_SPD.Add("15", _1_15_LIST_OF_CREDIT_NOTES_WHICH_RETURN_INVOICE_NO_IS_NOT_MENTIONED)
        Call ZENMEVEX_SPD.Add("16", _1_16_LIST_OF_PRODUCT_HAVING_WRONG_HSN_HARMONIZED_SYSTEM_NOMENCLATURE)
        Call ZENMEVEX_SPD.Add("17", _1_17_LIST_OF_DEBIT_NOTES_HAVING_TAX_FOR_UNREGISTERED_PARTY)
        Call ZENMEVEX_SPD.Add("18", _1_18_LIST_OF_PRODUCTS_WHOSE_INPUT_TAX_CREDIT_ITC_CANT_BE_AVAILED)
        Call ZENMEVEX_SPD.Add("19", _1_19_LIST_OF_INVOICES_CONTANING_BOTH_ITC_ELIGIBLE_AND_NON_ELIGIBLE_PRODUCTS)
        Call ZENMEVEX_SPD.Add("20", _1_20_LIST_OF_PARTY_WHOSE_ADDRESS_OR_CITY_OR_PHONE_OR_STATE_OR_PINCODE_IS_NOT_DEFINED)
        Call ZENMEVEX_SPD.Add("21", _1_21_LIST_OF_SUPPLIER_WHOSE_STATE_OR_PINCODE_IS_NOT_DEFINED)
        Call ZENMEVEX_SPD.Add("22", _1_22_COMPANY_INFORMATION_IS_NOT_CORRECT)
        ' Keys 23 to 27 hold text only under EINVCETYPE with the matching dtMn row at "Yes" and,
        ' on the picker path, a tick. In every other case they hold "".
        Call ZENMEVEX_SPD.Add("23", _2_3_LIST_OF_PRODUCT_HAVING_VEHICLE_NO_DIFFERENT_WITH_TRANSPORTATION_DATE_WITH_SAME_BILL_NO)
        Call ZENMEVEX_SPD.Add("24", _2_4_LIST_OF_BILL_ALL_PRODUCT_BARCODES_ARE_SAME)
        Call ZENMEVEX_SPD.Add("25", _2_5_LIST_OF_BILL_ALL_PRODUCT_BATCHCODES_ARE_SAME)
        Call ZENMEVEX_SPD.Add("26", _1_23_LIST_OF_PRODUCT_HAVING_WRONG_HSN)
        Call ZENMEVEX_SPD.Add("27", _2_6_LIST_OF_TRASPORTER_NAME_IS_EMPTY)
        ' Key 28 holds the multi-rate HSN title when preset, or when ticked in the picker.
        Call ZENMEVEX_SPD.Add("28", _2_4_LIST_OF_TRASPORTATION_ID_IS_EMPTY)
        Call ZENMEVEX_SPD.Add("29", _2_5_LIST_OF_TRASPORTATION_MODE_IS_EMPTY)
        Call ZENMEVEX_SPD.Add("30", _2_5_LIST_OF_TRASPORTATION_DISTANCE_IS_EMPTY)
        Call ZENMEVEX_SPD.Add("31", _2_2_LIST_OF_TRASPORTATION_NO_IS_EMPTY)
        Call ZENMEVEX_SPD.Add("32", _2_1_VEHICLE_NO_OR_TRANSPORTATION_DOCUMENT_NO_WITH_DOCUMENT_DATE_IS_NOT_PROPER_ACCORDING_TO_TRANSPORTATION_MODE)
        Call ZENMEVEX_SPD.Add("33", _2_7_SPECIAL_CHARACTERS_ARE_NOT_ALLOWED_IN_PARTY_NAME)
        Call ZENMEVEX_SPD.Add("34", _2_8_SPECIAL_CHARACTERS_ARE_NOT_ALLOWED_IN_PRODUCT_NAME)
        Call ZENMEVEX_SPD.Add("35", _2_9_MANDATORY_FIELDS_ARE_BALNK_FOR_UNREGISTER_PARTY)
        Call ZENMEVEX_SPD.Add("36", _1_24_MANDATORY_FIELDS_ARE_BALNK_FOR_UNREGISTER_SUPPLIER)
        ' Keys 37 to 40 are always added with an empty title, so the collection ends at key "40"
        ' on every run that gets this far.
        Call ZENMEVEX_SPD.Add("37", "")
        Call ZENMEVEX_SPD.Add("38", "")
        Call ZENMEVEX_SPD.Add("39", "")
        Call ZENMEVEX_SPD.Add("40", "")


        ' Both dates are shown as two-digit day, two-digit month and four-digit year. If lbl is
        ' left as Nothing, the resulting error is passed over because of On Error Resume Next, and
        ' the report call still runs.
        lbl.Text = "DATA EXCEPTION REPORT[" & Format(dt1, "dd/MM/yyyy") & " TO " & Format(dt2, "dd/MM/yyyy") & "]"
        ' The chosen titles are already in ZENMEVEX_SPD at this point. ConnectionString is passed
        ' on as given, even when it is empty.
        Call ZENMEVEX_GstValidationReport(dg, dt1, dt2, gridorexcel, pBar, ConnectionString, wbkname, RPTTYPE, frm2, EINVCETYPE, bill_no, dtMn, RegisterType)


    End Function


End Module
