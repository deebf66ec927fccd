Namespace HelpersObnorelPublic

    Public Module EMail

        ''' <summary>
        ''' With no explicit values, maiTo is 0 and maiCc is 1, so a ReceiverType never set reads as
        ''' maiTo.
        ''' </summary>
        Public Enum EmailReceiverType
            maiTo
            maiCc
        End Enum

        ''' <summary>A mail receiver: To or Cc, address and display name.</summary>
        Public Class EmailReceiver
            Public Property ReceiverType As EmailReceiverType
            Public Property Address As String
            Public Property DisplayName As String

            ''' <summary>
            ''' Stores the three values as given, without checking for an empty or Nothing address
            ''' or name.
            ''' </summary>
            Public Sub New(receiverType As EmailReceiverType, address As String, displayName As String)
                Me.ReceiverType = receiverType
                Me.Address = address
                Me.DisplayName = displayName
            End Sub
        End Class

    End Module

End Namespace
