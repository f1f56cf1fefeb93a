Public Class MainWindowTests

    <Fact>
    Public Sub TheEntryPointOpensTheMainWindow()
        Dim sTitle As String = Nothing
        RunOnUi(Sub() GetType(frmMain).Assembly.EntryPoint.Invoke(Nothing, Nothing),
                Sub(frmOpen)
                    If TypeOf frmOpen Is frmMain Then sTitle = frmOpen.Text : frmOpen.Close()
                End Sub)
        Assert.Equal("BizCardProV3バックアップ", sTitle)
    End Sub

    ''' <summary>
    ''' Presses 参照 and, in the folder dialog, opens the tree down to sChoose and presses OK, or
    ''' presses Cancel when sChoose is Nothing. Returns the folder box's text afterwards.
    ''' </summary>
    Private Function ChooseFolder(sChoose As String) As String
        Dim sResult As String = Nothing
        RunOnUi(Sub()
                    Using frm As New frmMain()
                        frm.Show()
                        frm.txtFolder.Text = "/before"
                        frm.btnReference.PerformClick()
                        sResult = frm.txtFolder.Text
                    End Using
                End Sub,
                Sub(frmOpen)
                    If TypeOf frmOpen Is frmMain Then Return
                    If sChoose IsNot Nothing Then
                        Dim tvFolder As TreeView = frmOpen.Controls.OfType(Of TreeView)().Single()
                        Dim tnNode As TreeNode = tvFolder.Nodes(0)
                        Do
                            tnNode.Expand()
                            tnNode = tnNode.Nodes.Cast(Of TreeNode)().First(
                                Function(tnChild) sChoose = CStr(tnChild.Tag) OrElse sChoose.StartsWith(CStr(tnChild.Tag).TrimEnd("/"c) & "/"))
                        Loop Until CStr(tnNode.Tag) = sChoose
                        tvFolder.SelectedNode = tnNode
                    End If
                    frmOpen.Controls.OfType(Of Button)().Single(Function(btn) btn.Text = If(sChoose Is Nothing, "Cancel", "OK")).PerformClick()
                End Sub)
        Return sResult
    End Function

    <Fact>
    Public Sub ReferenceSetsTheChosenFolderAndCancelKeepsTheOld()
        Dim sFolder As String = NewFolder()
        Assert.Equal(sFolder, ChooseFolder(sFolder))
        Assert.Equal("/before", ChooseFolder(Nothing))
    End Sub

End Class
