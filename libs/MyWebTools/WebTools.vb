Namespace MyWebTools

    Public Class WebMsgBox
        Public Shared Sub Show(ByVal parMsg As String)
            ToolsFun.WebMsgFun.Show(parMsg)
        End Sub
    End Class

    ''' <summary>Reads and writes controls by ID, in a container or on the page of the current request.</summary>
    Public Class ObjCtrlTool

        Private Shared ReadOnly Property CurrentPage As Page
            Get
                Return CType(HttpContext.Current.Handler, Page)
            End Get
        End Property

        ''' <summary>The control with that ID in the container or anywhere below it; Nothing when none.</summary>
        Public Shared Function FindCtrl(ByVal parContainer As Control, ByVal parID As String) As Control
            Dim ctrl As Control = parContainer.FindControl(parID)
            If ctrl IsNot Nothing Then Return ctrl
            For Each child As Control In parContainer.Controls
                ctrl = FindCtrl(child, parID)
                If ctrl IsNot Nothing Then Return ctrl
            Next
            Return Nothing
        End Function

        ''' <summary>A text box's or label's text, an input's value, a list's selected value; a check box gives "True" when ticked and "" when not.</summary>
        Public Shared Function GetCtrlVal(ByVal parContainer As Control, ByVal parID As String) As String
            Dim ctrl As Control = FindCtrl(parContainer, parID)
            If TypeOf ctrl Is CheckBox Then Return If(CType(ctrl, CheckBox).Checked, "True", "")
            If TypeOf ctrl Is ITextControl Then Return CType(ctrl, ITextControl).Text
            If TypeOf ctrl Is HtmlControls.HtmlInputControl Then Return CType(ctrl, HtmlControls.HtmlInputControl).Value
            If TypeOf ctrl Is ListControl Then Return CType(ctrl, ListControl).SelectedValue
            Return Nothing
        End Function

        Public Shared Function GetCtrlVal(ByVal parID As String) As String
            Return GetCtrlVal(CurrentPage, parID)
        End Function

        ''' <summary>Sets a control of the current page; a check box is ticked by True, "True", "1", "V" or a non-zero number.</summary>
        Public Shared Sub SetCtrlVal(ByVal parID As String, ByVal parValue As Object)
            Dim ctrl As Control = FindCtrl(CurrentPage, parID)
            Dim s As String = If(IsDBNull(parValue), "", CStr(parValue & ""))
            If TypeOf ctrl Is CheckBox Then
                CType(ctrl, CheckBox).Checked = (s = "True" OrElse s = "V" OrElse Val(s) <> 0)
            ElseIf TypeOf ctrl Is ListControl Then
                CType(ctrl, ListControl).SelectedValue = s
            ElseIf TypeOf ctrl Is ITextControl Then
                CType(ctrl, ITextControl).Text = s
            ElseIf TypeOf ctrl Is HtmlControls.HtmlInputControl Then
                CType(ctrl, HtmlControls.HtmlInputControl).Value = s
            End If
        End Sub

        Public Shared Sub SetCtrlToolTip(ByVal parID As String, ByVal parToolTip As String)
            Dim ctrl = TryCast(FindCtrl(CurrentPage, parID), WebControl)
            If ctrl IsNot Nothing Then ctrl.ToolTip = parToolTip
        End Sub

        Public Shared Function GetCtrlToolTip(ByVal parID As String) As String
            Dim ctrl = TryCast(FindCtrl(CurrentPage, parID), WebControl)
            Return If(ctrl Is Nothing, "", ctrl.ToolTip)
        End Function
    End Class

End Namespace
