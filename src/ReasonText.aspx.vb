' Manages reason texts sorted into reason groups on one web page. An outer grid lists the enabled
' groups, and expanding a group loads its non-deleted reasons into a nested grid with a form to
' add or edit text. During row binding, each button's group row position or ReasonID is stamped
' into its TabIndex, and the click handlers read it back through sender.TabIndex to find what to
' act on. Every change goes straight to the ReasonText table through the helper functions at the
' end; the nested grid is then rebuilt from the database, stored in Session("Dt_Reason") and
' rebound. A MySQL connection is opened in Page_Load and closed in Page_Unload on every request.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports POSMySQL.POSControl

Imports MySql.Data.MySqlClient

Partial Class Reasontext_ReasonText
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState
#Region "Object"
    ''' <summary>
    ''' Replaced in Page_Load by the connection from EstablishConnection; every query and command on
    ''' the page runs on it.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Class-level loop counter used by ReasontextGroup, SearchReasonByGroupID, ImgUp_Click and
    ''' ImgDown_Click; SearchMaxID and SearchMaxOrdering declare their own local i instead.
    ''' </summary>
    Dim i As Integer 'สำหรับใช้เป็น loop
    ' Held by BtnAddReason_Click from reading the maximums to the insert, so two adds in this
    ' application never take the same ReasonID.
    Shared ReadOnly AddLock As New Object
#End Region
    ''' <summary>
    ''' Running row counter shared by both RowDataBound handlers. It starts at 0 on each request, so
    ''' only the first grid bound in a request gets positions that start at 0.
    ''' </summary>
    Dim Index As Integer
    ''' <summary>
    ''' Set by SearchText and read right after it in ReasontextGroup to fill the group name column.
    ''' </summary>
    Dim strText As String = ""


    ''ประกาศ Subroutine
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on every request, postbacks included, because all event handlers below query
        ' through objCnn.
        objCnn = objDB.EstablishConnection()
        ' Groups are bound only on the first load. On postbacks the rows, and so the TabIndex
        ' values the handlers depend on, come back from view state.
        If Not IsPostBack Then
            ReasontextGroup()
        End If
    End Sub

    ''' <summary>
    ''' Copies each enabled group's ID and name into a two-column table and binds it to the outer
    ''' grid; row positions in that grid later serve as indexes for the buttons.
    ''' </summary>
    Sub ReasontextGroup()
        Dim dr As DataRow
        Dim dt As DataTable = SearchReasonTextGroup()
        Dim dt1 As New DataTable()
        dt1.Columns.Clear()
        dt1.Columns.Add("ReasonGroupID", Type.GetType("System.Int32"))
        dt1.Columns.Add("ReasonGroupName", Type.GetType("System.String"))

        For i = 0 To dt.Rows.Count - 1
            dr = dt1.NewRow
            dr(0) = dt.Rows(i)("ReasonGroupID")
            ' SearchText leaves the group name in strText. The column takes that text, or the raw
            ' column value when the text is empty.
            SearchText(dt.Rows(i)("ReasonGroupName"))
            If strText = "" Then
                dr(1) = dt.Rows(i)("ReasonGroupName")
            Else
                dr(1) = strText
            End If

            dt1.Rows.Add(dr)
        Next


        GvReasonGroup.DataSource = dt1
        GvReasonGroup.DataBind()

    End Sub
    ''' <summary>
    ''' Puts the given name into the shared strText field for ReasontextGroup to read.
    ''' </summary>
    Sub SearchText(ByVal ReasonGroupName As String)
        strText = ReasonGroupName
    End Sub

    ''' <summary>
    ''' Builds the table the nested grid shows for one group. It copies each non-deleted reason in
    ''' Ordering order and adds image URLs for the up and down arrows, so a reason can only move
    ''' toward a neighbour that exists.
    ''' </summary>
    Function SearchReasonByGroupID(ByVal ReasonGroupID As Integer) As DataTable
        Dim dr As DataRow
        Dim dt As DataTable
        Dim dt1 As New DataTable()
        dt1.Columns.Clear()
        dt1.Columns.Add("ReasonID", Type.GetType("System.String"))
        dt1.Columns.Add("ReasonGroupID", Type.GetType("System.String"))
        dt1.Columns.Add("ReasonText", Type.GetType("System.String"))
        dt1.Columns.Add("Ordering", Type.GetType("System.String"))
        dt1.Columns.Add("ImgUp", Type.GetType("System.String"))
        dt1.Columns.Add("ImgDown", Type.GetType("System.String"))
        dt = SearchReasonTextByGroupId(ReasonGroupID)
        ' With no reasons, the raw query table is returned without the ImgUp and ImgDown columns;
        ' callers check Rows.Count before binding it.
        If dt.Rows.Count > 0 Then
            Dim amount As Integer = CountReasonTextByGroupId(ReasonGroupID)
            ' A lone reason gets spacers in both slots, so it shows no arrows. The count query
            ' uses the same filter as the row query.
            If amount = 1 Then
                For i = 0 To dt.Rows.Count - 1
                    dr = dt1.NewRow
                    dr(0) = dt.Rows(i)("ReasonID")
                    dr(1) = dt.Rows(i)("ReasonGroupID")
                    dr(2) = dt.Rows(i)("ReasonText")
                    dr(3) = dt.Rows(i)("Ordering")
                    dr(4) = "~/images/spacer.gif"
                    dr(5) = "~/images/spacer.gif"

                    dt1.Rows.Add(dr)

                Next
            Else
                For i = 0 To dt.Rows.Count - 1
                    dr = dt1.NewRow
                    dr(0) = dt.Rows(i)("ReasonID")
                    dr(1) = dt.Rows(i)("ReasonGroupID")
                    dr(2) = dt.Rows(i)("ReasonText")
                    dr(3) = dt.Rows(i)("Ordering")
                    ' Case 0 is tested first. With three reasons, row 0 gets spacer and down, row
                    ' 1 gets up and down, and row 2 gets up and spacer.
                    Select Case i
                        Case 0
                            dr(4) = "~/images/spacer.gif"
                            dr(5) = "~/images/arrow_down_green.gif"
                        Case dt.Rows.Count - 1
                            dr(4) = "~/images/arrow_up_blue.gif"
                            dr(5) = "~/images/spacer.gif"
                        Case Else
                            dr(4) = "~/images/arrow_up_blue.gif"
                            dr(5) = "~/images/arrow_down_green.gif"
                    End Select
                    dt1.Rows.Add(dr)

                Next
            End If
            Return dt1
        Else
            Return dt
        End If
    End Function


    ''' <summary>
    ''' Stamps the row's position (0, 1, 2, …) into each button's CommandArgument and TabIndex. The
    ''' click handlers then use sender.TabIndex directly as an index into GvReasonGroup.Rows and
    ''' DataKeys.
    ''' </summary>
    Protected Sub GvReasonGroup_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GvReasonGroup.RowDataBound
        Dim ImgSearch As ImageButton
        Dim BtnAddReason As Button
        Dim BtnCancel As Button
        Dim BtnEditReason As Button
        If e.Row.RowType = DataControlRowType.DataRow Then
            ImgSearch = CType(e.Row.Cells(0).FindControl("ImgSearch"), ImageButton)
            BtnAddReason = CType(e.Row.Cells(0).FindControl("BtnAddReason"), Button)
            BtnEditReason = CType(e.Row.Cells(0).FindControl("BtnEditReason"), Button)
            BtnCancel = CType(e.Row.Cells(0).FindControl("BtnCancel"), Button)

            ImgSearch.CommandArgument = Index.ToString
            ImgSearch.TabIndex = Index

            BtnAddReason.CommandArgument = Index.ToString
            BtnAddReason.TabIndex = Index

            BtnEditReason.CommandArgument = Index.ToString
            BtnEditReason.TabIndex = Index

            BtnCancel.CommandArgument = Index.ToString
            BtnCancel.TabIndex = Index
            ' Advances the shared counter, so this only matches row positions while Index starts
            ' at 0 for this binding.
            Index += 1
        End If
    End Sub


    ''' <summary>
    ''' Toggles a group's nested reason list open or closed, using the plus or minus image URL as
    ''' the state flag. Each click also resets the add/edit form to add mode.
    ''' </summary>
    Protected Sub ImgSearch_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim ImgSearch As ImageButton
        Dim BtnAddReason As Button
        Dim BtnCancel As Button
        Dim BtnEditReason As Button
        Dim GvReason As GridView
        Dim PnAddReason As Panel
        Dim TxtReason As TextBox
        Dim LblReason As Label
        ' sender.tabindex is late-bound and holds the group row position set in
        ' GvReasonGroup_RowDataBound.
        ImgSearch = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("ImgSearch"), ImageButton)
        GvReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("GvReason"), GridView)
        PnAddReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("PnAddReason"), Panel)
        TxtReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("TxtReason"), TextBox)
        LblReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("LblReason"), Label)
        BtnEditReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("BtnEditReason"), Button)
        BtnCancel = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("BtnCancel"), Button)
        BtnAddReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("BtnAddReason"), Button)
        TxtReason.Text = ""
        LblReason.Text = "Add Reason"
        BtnEditReason.Visible = False
        BtnCancel.Visible = False
        BtnAddReason.Visible = True
        ' An image URL other than plus or minus changes nothing except the form reset above.
        If ImgSearch.ImageUrl = "~/images/menu_plus.gif" Then
            ' Reasons load from the database only while the nested grid is empty. After that its
            ' rows persist across postbacks, so a later expand only shows them again.
            If GvReason.Rows.Count = 0 Then

                Dim dt1 As DataTable
                dt1 = SearchReasonByGroupID(CInt(GvReasonGroup.DataKeys(sender.tabindex).Value))
                If dt1.Rows.Count > 0 Then
                    ' The session table has to be set before DataBind, because
                    ' GvReason_RowDataBound reads each row's ReasonID from it.
                    Session("Dt_Reason") = dt1
                    GvReason.DataSource = dt1
                    ' The nested grid's handler is attached in code, so each DataBind on GvReason
                    ' in this file is preceded by AddHandler; without it the row buttons keep no
                    ' ReasonID.
                    AddHandler GvReason.RowDataBound, AddressOf GvReason_RowDataBound
                    GvReason.DataBind()
                    ImgSearch.ImageUrl = "~/images/menu_minus.gif"
                    GvReason.Visible = True
                    PnAddReason.Visible = True
                Else

                    ImgSearch.ImageUrl = "~/images/menu_minus.gif"
                    GvReason.DataSource = Nothing
                    GvReason.DataBind()
                    GvReason.Visible = True
                    PnAddReason.Visible = True
                End If
            Else
                ImgSearch.ImageUrl = "~/images/menu_minus.gif"
                GvReason.Visible = True
                PnAddReason.Visible = True
            End If
        Else
            If ImgSearch.ImageUrl = "~/images/menu_minus.gif" Then
                GvReason.Visible = False
                PnAddReason.Visible = False
                ImgSearch.ImageUrl = "~/images/menu_plus.gif"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a reason to the group in the clicked row. The new ReasonID is one above the highest in
    ''' the whole table, and its Ordering is one above the highest in the group; then the nested
    ''' grid is refreshed.
    ''' </summary>
    Protected Sub BtnAddReason_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim TxtReason As TextBox
        Dim GvReason As GridView
        TxtReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("TxtReason"), TextBox)
        GvReason = CType(GvReasonGroup.Rows(sender.tabindex).FindControl("GvReason"), GridView)
        Dim ResultText As String = ""
        Try
            ' An empty text shows a browser alert and stops before any database access.
            If TxtReason.Text = "" Then
                ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('กรุณากรอก ข้อความ');</script>", False)
                Exit Sub
            End If
            Dim Maxid As Integer
            Dim Maxorder As Integer
            Dim Inserted As Boolean
            SyncLock AddLock
                ' Example: if the highest ReasonID is 12 and the group's highest Ordering is 4,
                ' the new reason gets ID 13 and Ordering 5. Deleted rows still count in both
                ' maximums.
                Maxid = SearchMaxID()
                Maxorder = SearchMaxOrdering(CInt(GvReasonGroup.DataKeys(sender.tabindex).Value))

                Inserted = InsertReasonText(Maxid, CInt(GvReasonGroup.DataKeys(sender.tabindex).Value), TxtReason.Text, Maxorder, ResultText)
            End SyncLock
            ' A failed insert returns False with the database message, which is shown in LblErr;
            ' any other exception is caught below and shown in full.
            If Inserted Then
                'Insert ข้อมูลเสร็จแล้ว Refresh ข้อมูล
                Dim dt2 As DataTable
                dt2 = SearchReasonByGroupID(CInt(GvReasonGroup.DataKeys(sender.tabindex).Value))
                Session("Dt_Reason") = dt2
                GvReason.DataSource = dt2
                AddHandler GvReason.RowDataBound, AddressOf GvReason_RowDataBound
                GvReason.DataBind()
                TxtReason.Text = ""
            Else
                LblErr.Text = ResultText
            End If
        Catch ex As Exception
            LblErr.Text = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Stamps each reason row's ReasonID into the CommandArgument and TabIndex of its delete, edit,
    ''' up and down controls. Session("Dt_Reason") must hold the same rows in the same order as the
    ''' grid being bound.
    ''' </summary>
    Protected Sub GvReason_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim dt As DataTable
            Dim LbntDeleted As LinkButton
            Dim LbntEdit As LinkButton
            Dim ImgUp As ImageButton
            Dim ImgDown As ImageButton
            LbntDeleted = CType(e.Row.Cells(0).FindControl("LbntDeleted"), LinkButton)
            LbntEdit = CType(e.Row.Cells(0).FindControl("LbntEdit"), LinkButton)
            ImgUp = CType(e.Row.Cells(0).FindControl("ImgUp"), ImageButton)
            ImgDown = CType(e.Row.Cells(0).FindControl("ImgDown"), ImageButton)
            ' Index is the position of the current grid row, used to pick the matching row from
            ' the session table.
            dt = CType(Session("Dt_Reason"), DataTable)
            LbntDeleted.CommandArgument = dt.Rows(Index)("ReasonID")
            ' TabIndex is a Short, so this conversion holds only for ReasonIDs up to 32767.
            LbntDeleted.TabIndex = dt.Rows(Index)("ReasonID")

            LbntEdit.CommandArgument = dt.Rows(Index)("ReasonID")
            LbntEdit.TabIndex = dt.Rows(Index)("ReasonID")

            ImgUp.CommandArgument = dt.Rows(Index)("ReasonID")
            ImgUp.TabIndex = dt.Rows(Index)("ReasonID")

            ImgDown.CommandArgument = dt.Rows(Index)("ReasonID")
            ImgDown.TabIndex = dt.Rows(Index)("ReasonID")
            Index += 1
        End If
    End Sub

    ''' <summary>
    ''' Marks the clicked reason as deleted, then rebuilds the nested grid of the group it belonged
    ''' to.
    ''' </summary>
    Protected Sub LbntDeleted_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim ReasonID As Integer = CInt(sender.tabindex)
            Dim ResultText As String = ""
            Dim dt As DataTable
            ' The reason is read before deleting so its ReasonGroupID is known. The query has no
            ' Deleted filter, so the row is still found afterwards.
            dt = SearchReasonTextByReasonID(ReasonID)
            If DeleteReasonText(ReasonID, ResultText) Then

                ' Finds the outer grid row whose data key matches the reason's group, comparing as
                ' text. If none matches, row 0 is used.
                Dim GroupRowIndex As Integer = 0
                For j As Integer = 0 To GvReasonGroup.Rows.Count - 1
                    If GvReasonGroup.DataKeys(j).Value.ToString = dt.Rows(0)("ReasonGroupID") Then
                        GroupRowIndex = j
                        Exit For
                    End If
                Next

                Dim GvReason As GridView
                GvReason = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("GvReason"), GridView)
                Dim dt2 As DataTable
                dt2 = SearchReasonByGroupID(CInt(dt.Rows(0)("ReasonGroupID")))
                ' When the last reason of a group is deleted, the grid is bound to Nothing so it
                ' shows empty.
                If dt2.Rows.Count > 0 Then
                    Session("Dt_Reason") = dt2
                    GvReason.DataSource = dt2
                    AddHandler GvReason.RowDataBound, AddressOf GvReason_RowDataBound
                    GvReason.DataBind()
                    GvReason.Visible = True
                Else
                    GvReason.DataSource = Nothing
                    GvReason.DataBind()
                    GvReason.Visible = True
                End If

            Else
                LblErr.Text = ResultText
            End If

        Catch ex As Exception
            LblErr.Text = ex.ToString
        End Try

    End Sub

    ''' <summary>
    ''' Pairs with Page_Load: the connection opened for this request is closed when the page
    ''' unloads.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Loads the clicked reason's text into its group's form and switches that form to edit mode,
    ''' showing the edit and cancel buttons and hiding add.
    ''' </summary>
    Protected Sub LbntEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim BtnAddReason As Button
            Dim BtnCancel As Button
            Dim BtnEditReason As Button
            ' TabIndex holds the ReasonID set in GvReason_RowDataBound.
            Dim ReasonId As Integer = CInt(sender.tabindex)
            Dim dt As DataTable
            dt = SearchReasonTextByReasonID(ReasonId)

            Dim GroupRowIndex As Integer = 0
            For j As Integer = 0 To GvReasonGroup.Rows.Count - 1
                ' Same group-row search as in LbntDeleted_Click, with the same fallback to row 0.
                If GvReasonGroup.DataKeys(j).Value.ToString = dt.Rows(0)("ReasonGroupID") Then
                    GroupRowIndex = j
                    Exit For
                End If
            Next
            Dim TxtReason As TextBox
            Dim LblReason As Label
            TxtReason = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("TxtReason"), TextBox)
            LblReason = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("LblReason"), Label)
            BtnEditReason = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("BtnEditReason"), Button)
            BtnCancel = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("BtnCancel"), Button)
            BtnAddReason = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("BtnAddReason"), Button)

            LblReason.Text = "แก้ไขเหตุผล"
            ' BtnEditReason_Click updates the ReasonID held here. It is kept in this page's view
            ' state under the group row, so each open form saves the reason it was given.
            ViewState("ReasonID" & GroupRowIndex) = dt.Rows(0)("ReasonID")
            TxtReason.Text = dt.Rows(0)("ReasonText")
            BtnEditReason.Visible = True
            BtnCancel.Visible = True
            BtnAddReason.Visible = False
        Catch ex As Exception
            LblErr.Text = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Saves the edited text for the reason held in view state for this group row, refreshes the
    ''' nested grid and returns the form to add mode.
    ''' </summary>
    Protected Sub BtnEditReason_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim TxtReason As TextBox
        Dim GvReason As GridView
        Dim LblReason As Label
        Dim BtnEditReason As Button
        Dim BtnCancel As Button
        Dim BtnAddReason As Button
        ' sender.TabIndex is the group row position, matching the key under which LbntEdit_Click
        ' stored the ReasonID.
        TxtReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("TxtReason"), TextBox)
        GvReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("GvReason"), GridView)
        LblReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("LblReason"), Label)
        BtnEditReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("BtnEditReason"), Button)
        BtnCancel = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("BtnCancel"), Button)
        BtnAddReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("BtnAddReason"), Button)
        Dim ResultText As String = ""
        ' With no ReasonID held for this group row, CInt gives 0.
        Dim ReasonID As Integer = CInt(ViewState("ReasonID" & sender.TabIndex))
        ' An empty text shows the alert and leaves the form in edit mode.
        If TxtReason.Text = "" Then
            ScriptManager.RegisterStartupScript(Page, GetType(String), "Test", "<script>alert('กรุณากรอก ข้อความ');</script>", False)
        Else
            ' On failure the form stays in edit mode and the database message goes to LblErr.
            If UpdateReasonText(ReasonID, TxtReason.Text, ResultText) Then
                Dim dt As DataTable
                'จะ Update ก็ให้ Refresh ข้อมูลข้างใน
                dt = SearchReasonByGroupID(CInt(GvReasonGroup.DataKeys(sender.TabIndex).Value))
                Session("Dt_Reason") = dt
                GvReason.DataSource = dt
                AddHandler GvReason.RowDataBound, AddressOf GvReason_RowDataBound
                GvReason.DataBind()
                TxtReason.Text = ""
                LblReason.Text = "Add Reason"
                BtnEditReason.Visible = False
                BtnCancel.Visible = False
                BtnAddReason.Visible = True
            Else
                LblErr.Text = ResultText
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops any edit in progress by clearing the text and restoring add mode; nothing is written
    ''' to the database.
    ''' </summary>
    Protected Sub BtnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim TxtReason As TextBox
        Dim LblReason As Label
        Dim BtnEditReason As Button
        Dim BtnCancel As Button
        Dim BtnAddReason As Button
        TxtReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("TxtReason"), TextBox)
        LblReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("LblReason"), Label)
        BtnEditReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("BtnEditReason"), Button)
        BtnCancel = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("BtnCancel"), Button)
        BtnAddReason = CType(GvReasonGroup.Rows(sender.TabIndex).FindControl("BtnAddReason"), Button)
        TxtReason.Text = ""
        LblReason.Text = "Add Reason"
        BtnEditReason.Visible = False
        BtnCancel.Visible = False
        BtnAddReason.Visible = True
    End Sub

    ''' <summary>
    ''' Moves a reason up one place by swapping its Ordering value with that of the reason shown
    ''' just above it in the nested grid, then rebinds that grid.
    ''' </summary>
    Protected Sub ImgUp_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try
            Dim ReasonId As Integer = CInt(sender.tabindex)
            Dim dt1 As DataTable
            dt1 = SearchReasonTextByReasonID(ReasonId)
            Dim OrderingFirst As Integer
            ' Ordering is read from the database rather than from the grid, so the swap uses the
            ' values currently stored.
            OrderingFirst = CInt(dt1.Rows(0)("Ordering"))
            Dim GroupRowIndex As Integer = 0
            For j As Integer = 0 To GvReasonGroup.Rows.Count - 1
                If GvReasonGroup.DataKeys(j).Value.ToString = dt1.Rows(0)("ReasonGroupID") Then
                    GroupRowIndex = j
                    Exit For
                End If
            Next
            Dim GvReason As GridView
            GvReason = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("GvReason"), GridView)
            Dim indexreasonid As Integer = 0
            ' Locates the reason's position in the grid through its data keys. The grid is in
            ' Ordering order, so the row above is the next lower Ordering.
            For i = 0 To GvReason.Rows.Count - 1
                If GvReason.DataKeys(i).Value.ToString = dt1.Rows(0)("ReasonID") Then
                    indexreasonid = i
                    Exit For
                End If
            Next
            Dim ReasonIdBefore As Integer
            ' The up arrow is a spacer on the first row, so a click normally comes from a row at
            ' position 1 or later.
            ReasonIdBefore = GvReason.DataKeys(indexreasonid - 1).Value
            Dim dt2 As DataTable
            dt2 = SearchReasonTextByReasonID(ReasonIdBefore)
            Dim OrderingBefore As Integer
            OrderingBefore = CInt(dt2.Rows(0)("Ordering"))
            Dim ResultText As String = ""
            ' Example: if this reason has Ordering 5 and the one above has 3, this reason becomes
            ' 3 and the other becomes 5. Each update stops the handler on failure and shows its
            ' message.
            If Not UpdateOrdering(ReasonId, OrderingBefore, ResultText) Then
                LblErr.Text = ResultText
                Exit Sub
            End If
            If Not UpdateOrdering(ReasonIdBefore, OrderingFirst, ResultText) Then
                LblErr.Text = ResultText
                Exit Sub
            End If
            Dim dt3 As DataTable
            ' The rebuilt table also recalculates which rows show arrows after the swap.
            dt3 = SearchReasonByGroupID(CInt(dt1.Rows(0)("ReasonGroupID")))
            Session("Dt_Reason") = dt3
            GvReason.DataSource = dt3
            AddHandler GvReason.RowDataBound, AddressOf GvReason_RowDataBound
            GvReason.DataBind()


        Catch ex As Exception
            LblErr.Text = ex.ToString
        End Try


    End Sub

    ''' <summary>
    ''' Mirror of ImgUp_Click: swaps Ordering with the reason shown just below, then rebinds the
    ''' nested grid.
    ''' </summary>
    Protected Sub ImgDown_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Try
            Dim ReasonId As Integer = CInt(sender.tabindex)
            Dim dt1 As DataTable
            dt1 = SearchReasonTextByReasonID(ReasonId)
            Dim OrderingFirst As Integer
            OrderingFirst = CInt(dt1.Rows(0)("Ordering"))
            Dim GroupRowIndex As Integer = 0
            For j As Integer = 0 To GvReasonGroup.Rows.Count - 1
                If GvReasonGroup.DataKeys(j).Value.ToString = dt1.Rows(0)("ReasonGroupID") Then
                    GroupRowIndex = j
                    Exit For
                End If
            Next
            Dim GvReason As GridView
            GvReason = CType(GvReasonGroup.Rows(GroupRowIndex).FindControl("GvReason"), GridView)
            Dim indexreasonid As Integer = 0
            For i = 0 To GvReason.Rows.Count - 1
                If GvReason.DataKeys(i).Value.ToString = dt1.Rows(0)("ReasonID") Then
                    indexreasonid = i
                    Exit For
                End If
            Next
            Dim ReasonIdAfter As Integer
            ' The down arrow is a spacer on the last row, so the next position normally exists.
            ReasonIdAfter = GvReason.DataKeys(indexreasonid + 1).Value
            Dim dt2 As DataTable
            dt2 = SearchReasonTextByReasonID(ReasonIdAfter)
            Dim OrderingAfter As Integer
            OrderingAfter = CInt(dt2.Rows(0)("Ordering"))
            Dim ResultText As String = ""
            ' Example: Ordering 2 swapped with a following 7 leaves this reason at 7 and the other
            ' at 2.
            If Not UpdateOrdering(ReasonId, OrderingAfter, ResultText) Then
                LblErr.Text = ResultText
                Exit Sub
            End If
            If Not UpdateOrdering(ReasonIdAfter, OrderingFirst, ResultText) Then
                LblErr.Text = ResultText
                Exit Sub
            End If
            Dim dt3 As DataTable
            dt3 = SearchReasonByGroupID(CInt(dt1.Rows(0)("ReasonGroupID")))
            Session("Dt_Reason") = dt3
            GvReason.DataSource = dt3
            AddHandler GvReason.RowDataBound, AddressOf GvReason_RowDataBound
            GvReason.DataBind()

        Catch ex As Exception
            LblErr.Text = ex.ToString
        End Try
    End Sub

#Region "Function และ ใช้ Insert,Delete,Update,Search ข้อมูลทั้งหมด"
    ''' <summary>
    ''' Returns every column of the enabled reason groups, which ReasontextGroup uses to build the
    ''' outer grid.
    ''' </summary>
    Function SearchReasonTextGroup() As DataTable
        Dim dt As DataTable
        Dim strSQL As String = ""
        strSQL = "Select * From ReasonTextGroup Where Enabled=1"
        dt = objDB.List(strSQL, objCnn)
        Return dt
    End Function
    ''' <summary>
    ''' Returns a group's non-deleted reasons sorted by Ordering, the order both the grid and the
    ''' arrow layout rely on.
    ''' </summary>
    Function SearchReasonTextByGroupId(ByVal ReasonGroupId As Integer) As DataTable
        Dim dt As DataTable
        Dim strSQL As String = ""
        strSQL = "Select * From ReasonText Where Deleted=0 And ReasonGroupID=" & ReasonGroupId.ToString & " Order By Ordering"
        dt = objDB.List(strSQL, objCnn)
        Return dt
    End Function
    ''' <summary>
    ''' Returns the reason with this ID whether or not it is marked deleted; callers read row 0
    ''' without checking that a row exists.
    ''' </summary>
    Function SearchReasonTextByReasonID(ByVal ReasonID As Integer) As DataTable
        Dim dt As DataTable
        Dim strSQL As String = ""
        strSQL = "Select * From ReasonText Where ReasonID=" & ReasonID.ToString
        dt = objDB.List(strSQL, objCnn)
        Return dt
    End Function
    ''' <summary>
    ''' Counts a group's non-deleted reasons with the same filter as SearchReasonTextByGroupId, so
    ''' the count matches that query's row count.
    ''' </summary>
    Function CountReasonTextByGroupId(ByVal ReasonGroupId As Integer) As Integer
        Dim amount As Integer
        Dim dt As DataTable
        Dim strSQL As String = ""
        amount = 0
        strSQL = "Select count(ReasonId)As Amount From ReasonText Where Deleted=0 And ReasonGroupID=" & ReasonGroupId.ToString
        dt = objDB.List(strSQL, objCnn)
        amount = CInt(dt.Rows(0)("Amount"))
        Return amount
    End Function

    ''' <summary>
    ''' Returns the next ReasonID to use: the table-wide maximum plus one, or 1 when the table has
    ''' no rows.
    ''' </summary>
    Function SearchMaxID() As Integer
        Dim i As Integer
        Dim dt As DataTable
        i = 0
        dt = objDB.List("select Max(ReasonID) as MaxId from ReasonText", objCnn)
        If dt.Rows.Count > 0 Then
            ' MAX over an empty table yields one row holding NULL, which is the case that returns
            ' 1.
            If Not IsDBNull(dt.Rows(0)("MaxID")) Then
                i = dt.Rows(0)("MaxID") + 1
            Else
                i = 1
            End If
        End If
        Return i
    End Function
    ''' <summary>
    ''' Returns the next Ordering for a group: the group's maximum plus one, deleted rows included,
    ''' or 1 for a group with no rows.
    ''' </summary>
    Function SearchMaxOrdering(ByVal ReasonGroupID As Integer) As Integer
        Dim i As Integer
        Dim dt As DataTable
        i = 0
        dt = objDB.List("Select Max(Ordering)as MaxOrdering From ReasonText Where ReasonGroupID=" & ReasonGroupID.ToString, objCnn)
        If dt.Rows.Count > 0 Then
            If Not IsDBNull(dt.Rows(0)("MaxOrdering")) Then
                i = dt.Rows(0)("MaxOrdering") + 1
            Else
                i = 1
            End If
        End If
        Return i
    End Function
    ''' <summary>
    ''' Inserts one reason row and reports success. On any exception it returns False and puts the
    ''' message in ResultText instead of throwing.
    ''' </summary>
    Function InsertReasonText(ByVal ReasonID As Integer, ByVal ReasonGroupID As Integer, ByVal ReasonText As String, ByVal Ordering As Integer, ByRef ResultText As String) As Boolean
        Dim strSQL As String = "Insert Into ReasonText(ReasonID,ReasonGroupID,ReasonText,Ordering)"
        ' The text goes through MySqlHelper.EscapeString before it is placed inside the quotes;
        ' the numeric values are inserted as plain digits.
        strSQL &= "Values(" & ReasonID.ToString & "," & ReasonGroupID.ToString & ",'" & MySqlHelper.EscapeString(ReasonText) & "'," & Ordering.ToString & ")"
        Try
            objDB.sqlExecute(strSQL, objCnn)
            ResultText = ""
            Return True
        Catch ex As Exception
            ResultText = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Replaces the text of one reason, escaped the same way as in InsertReasonText. A ReasonID
    ''' that matches no row changes nothing and still returns True.
    ''' </summary>
    Function UpdateReasonText(ByVal ReasonID As Integer, ByVal ReasonText As String, ByRef ResultText As String) As Boolean
        Dim strSQL As String = "Update ReasonText Set ReasonText='" & MySqlHelper.EscapeString(ReasonText) & "' Where ReasonID=" & ReasonID.ToString
        Try
            objDB.sqlExecute(strSQL, objCnn)
            ResultText = ""
            Return True
        Catch ex As Exception
            ResultText = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletion is a soft delete: it sets Deleted to 1, which hides the row from the group and
    ''' count queries while the ID and ordering maximums still see it.
    ''' </summary>
    Function DeleteReasonText(ByVal ReasonID As Integer, ByRef ResultText As String) As Boolean
        Dim strSQL As String = "Update ReasonText Set Deleted= 1 Where ReasonID=" & ReasonID.ToString
        Try
            objDB.sqlExecute(strSQL, objCnn)
            ResultText = ""
            Return True
        Catch ex As Exception
            ResultText = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets one reason's Ordering to the given value. ImgUp_Click and ImgDown_Click call it twice
    ''' to swap two positions.
    ''' </summary>
    Function UpdateOrdering(ByVal ReasonID As Integer, ByVal Position As Integer, ByRef ResultText As String) As Boolean
        Dim strSQL As String = "Update ReasonText Set Ordering=" & Position.ToString & " Where ReasonID=" & ReasonID.ToString
        Try
            objDB.sqlExecute(strSQL, objCnn)
            ResultText = ""
            Return True
        Catch ex As Exception
            ResultText = ex.Message
            Return False
        End Try
    End Function
#End Region
End Class
