' Defines Library, a serializable pair of Path and Guid that MakeListLibrary fills and
' SaveListLibrary writes, and Compare_Library, which orders entries by Path using
' String.CompareTo.
Partial Module Common

    Friend Class Compare_Library
        Implements IComparer(Of Library)
        Friend Function Compare(x As Library, y As Library) As Integer Implements IComparer(Of Library).Compare
            Return x.Path.CompareTo(y.Path)
        End Function
    End Class

    <Serializable()> Friend Class Library
        Friend Path As String = ""
        Friend Guid As String = ""

        Friend Function DeepCopy() As Library
            ' Clones an object
            Return Utilities.DeepCopy(Me)
        End Function

    End Class

End Module
