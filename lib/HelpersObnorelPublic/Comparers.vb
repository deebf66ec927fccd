Namespace HelpersObnorelPublic

    Public NotInheritable Class Comparers

        Public NotInheritable Class FileInfo

            ''' <summary>Sorts files newest first by creation time.</summary>
            Public Class CreationTime_DESC
                Implements IComparer(Of System.IO.FileInfo)

                Public Function Compare(x As System.IO.FileInfo, y As System.IO.FileInfo) As Integer Implements IComparer(Of System.IO.FileInfo).Compare
                    Return y.CreationTime.CompareTo(x.CreationTime)
                End Function
            End Class

        End Class

    End Class

End Namespace
