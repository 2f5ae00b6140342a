Namespace Product
''' <summary>
''' Typed wrapper over an ArrayList of ProductAttributeInfo. Add, Insert and Item accept and return
''' that type, while the ICollection members delegate straight to the list.
''' </summary>
<Serializable()> _
Public Class ProductAttributeCollection
    Implements ICollection

    Private items As Collections.ArrayList

    Public Sub New()
        items = New Collections.ArrayList
    End Sub

    '向集合中添加一个产品属性
    Public Sub Add(ByVal attributeInfo As ProductAttributeInfo)
        items.Add(attributeInfo)
    End Sub

    '从集合中移除一个指定索引的产品属性
    Public Sub RemoveAt(ByVal itemIndex As Int32)
        items.RemoveAt(itemIndex)
    End Sub

    '从集合中移除一个产品属性
    Public Sub Remove(ByVal attributeInfo As ProductAttributeInfo)
        ' Removes the first element equal to attributeInfo and does nothing if none is found.
        items.Remove(attributeInfo)
    End Sub

    '将一个产品属性添加到集合中的指定位置
    Public Sub Insert(ByVal itemIndex As Int32, ByVal attributeInfo As ProductAttributeInfo)
        items.Insert(itemIndex, attributeInfo)
    End Sub

    '排序
    Public Sub Sort()
        ' ArrayList.Sort uses each element's IComparable implementation and throws
        ' InvalidOperationException if the elements cannot be compared.
        items.Sort()
    End Sub

    '获取指定索引的产品属性
    Default Public ReadOnly Property Item(ByVal index As Int32) As ProductAttributeInfo
        Get
            ' An index outside 0 to Count-1 throws ArgumentOutOfRangeException from the underlying
            ' list.
            Return CType(items(index), ProductAttributeInfo)
        End Get

    End Property

    '将集合转换为字符串
    Public Overrides Function ToString() As String
        Dim attrString As String = ""
        ' Builds one HTML fragment per attribute. Example: name Size with selection list S,M gives
        ' "<b>Size</b>: S,M<br>". An empty collection gives an empty string.
        For Each attr As ProductAttributeInfo In Me
            attrString &= _
                String.Format("<b>{0}</b>: {1}<br>", attr.Name, attr.SelectionList)
        Next
        Return attrString
    End Function

    Public Function ToXML() As String
        ' The reverse direction, Utility.XmlToObject with the same type, is used by
        ' ProductAttributeTemplateInfo.DisplaySelectionList.
        Return TeltaDex.Common.Utility.ObjectToXML(GetType(ProductAttributeCollection), Me)
    End Function

#Region " ICollection 实现 "
    '***************************************************************************************************************************
    '** ICollection Implementation
    '***************************************************************************************************************************
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        items.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return items.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return items.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return items.SyncRoot
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
        Return items.GetEnumerator()
    End Function
#End Region
End Class
End Namespace
