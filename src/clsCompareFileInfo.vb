' Orders FileInfo objects by last write time for sorting routines that take a non-generic
' IComparer, such as Array.Sort. Compare turns each time into a fixed-width digit string and
' compares the strings. SortOrder picks whether older or newer files come first, and it defaults
' to oldest first.
Imports System.IO

Public Class clsCompareFileInfo
    Implements IComparer

    Public Enum eSortOrder
        eOldestFirst = 0
        eLatestFirst = 1
    End Enum

    Private m_eSortOrder As eSortOrder = eSortOrder.eOldestFirst

    Public Property SortOrder() As eSortOrder
        Set(ByVal Value As eSortOrder)
            m_eSortOrder = Value
        End Set
        Get
            Return m_eSortOrder
        End Get
    End Property

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

        ' An argument that is not a FileInfo throws an InvalidCastException here, outside the Try
        ' blocks below.
        Dim fileInfoX As FileInfo = CType(x, FileInfo)
        Dim fileInfoY As FileInfo = CType(y, FileInfo)

        ' Every part is padded to a fixed width so that text order matches time order. Month 3
        ' becomes "03", so it sorts before "11" rather than after it as "3" would. Times that
        ' differ by less than a millisecond compare equal.
        Dim szTimeX As String = fileInfoX.LastWriteTime.Year & fileInfoX.LastWriteTime.Month.ToString.PadLeft(2, "0") & fileInfoX.LastWriteTime.Day.ToString.PadLeft(2, "0") & fileInfoX.LastWriteTime.Hour.ToString.PadLeft(2, "0") & fileInfoX.LastWriteTime.Minute.ToString.PadLeft(2, "0") & fileInfoX.LastWriteTime.Second.ToString.PadLeft(2, "0") & fileInfoX.LastWriteTime.Millisecond.ToString.PadLeft(3, "0")
        Dim szTimeY As String = fileInfoY.LastWriteTime.Year & fileInfoY.LastWriteTime.Month.ToString.PadLeft(2, "0") & fileInfoY.LastWriteTime.Day.ToString.PadLeft(2, "0") & fileInfoY.LastWriteTime.Hour.ToString.PadLeft(2, "0") & fileInfoY.LastWriteTime.Minute.ToString.PadLeft(2, "0") & fileInfoY.LastWriteTime.Second.ToString.PadLeft(2, "0") & fileInfoY.LastWriteTime.Millisecond.ToString.PadLeft(3, "0")

        Select Case m_eSortOrder
            Case eSortOrder.eOldestFirst
                Try
                    Return String.Compare(szTimeX, szTimeY)
                Catch ex As System.Exception
                    Return 0
                End Try
            Case eSortOrder.eLatestFirst
                Try
                    ' Swapping the arguments reverses the order, so the newest file comes first.
                    Return String.Compare(szTimeY, szTimeX)
                Catch ex As System.Exception
                    Return 0
                End Try
        End Select

    End Function

End Class
