' Fills a web ListControl from the cached category table, giving each item its full path as text
' and its id as value. The SetCategoryList overloads fall through to the three-argument form,
' which starts BindData at the top level -1 and can put an extra first item in front. BindData
' then walks the table depth-first.
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI

Namespace Category
    Public Class CategoryTree

        Private Shared _Instance As CategoryTree

        ''' <summary>
        ''' Creates the tree helper on first access and returns that same object afterwards.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As CategoryTree
            Get
                If IsNothing(_Instance) Then
                    _Instance = New CategoryTree()
                End If
                Return _Instance
            End Get
        End Property

        ''' <summary>
        ''' Filters the table to the children of categoryFatherID and adds each one, followed by its
        ''' own subtree unless IsOnlyTop is set, so children come right after their parent. The text
        ''' "-1" compares equal to -1, so top-level items use the bare name. For example, A(1) with
        ''' child B(4) gives "A" and then "A &gt; B".
        ''' </summary>
        Private Sub BindData(ByRef listControl As ListControl, _
                             ByVal dt As DataTable, _
                             ByVal categoryFatherID As String, _
                             ByVal categoryFatherName As String, _
                             ByVal IsOnlyTop As Boolean, _
                             ByVal PathSeparator As String)
            Using dv As New DataView(dt)
                dv.RowFilter = "CategoryFatherID = " & categoryFatherID
                Dim categoryID As String
                For Each drv As DataRowView In dv

                    Dim FullCategoryName As String = categoryFatherName
                    categoryID = drv("CategoryID").ToString
                    If Not categoryFatherID = -1 Then
                        FullCategoryName = String.Format("{0}{1}{2}", FullCategoryName, PathSeparator, drv("CategoryName"))
                    Else
                        FullCategoryName = drv("CategoryName")
                    End If

                    listControl.Items.Add(New ListItem(FullCategoryName, categoryID))
                    If Not IsOnlyTop Then
                        BindData(listControl, dt, categoryID, FullCategoryName, False, PathSeparator)
                    End If
                Next
            End Using

        End Sub

        Public Sub SetCategoryList(ByRef listControl As ListControl)
            SetCategoryList(listControl, "")
        End Sub

        Public Sub SetCategoryList(ByRef listControl As ListControl, ByVal firstText As String)
            SetCategoryList(listControl, firstText, False)
        End Sub

        Public Sub SetCategoryList(ByRef listControl As ListControl, ByVal firstText As String, ByVal IsOnlyTop As Boolean)
            Using dataTB As DataTable = CategoryController.GetTreeTable()
                BindData(listControl, dataTB, CStr(-1), "", IsOnlyTop, " > ")
                ' An empty firstText adds no extra item; otherwise that item goes at index 0 with
                ' the value "-1".
                If firstText.Length > 0 Then
                    listControl.Items.Insert(0, New ListItem(firstText, CStr(-1)))
                End If
            End Using
        End Sub

    End Class
End Namespace
