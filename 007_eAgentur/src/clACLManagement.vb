' Answers whether the session user may read a row. Wiki pages and spaces are judged by their
' space's rights, and other tables by the row's own ACL column. Any exception is logged and yields
' False.
Imports System

Public Class clACLManagement
    Public Shared Function CheckReadAccess(ByVal DataBlock As clDataBlock, ByVal oItem As clRowIdentifier) As Boolean
        Try
            Select Case oItem.TableID
                Case "Y1"
                    Dim oP As New clWikiPage(DataBlock, oItem.Key, oItem.Owner)
                    ' A page whose key comes back empty is treated as unreadable.
                    If String.IsNullOrEmpty(oP.Key) Then Return False
                    Return clWikiSpace.GetSpace(DataBlock, oP.SpaceID).CheckRight(oP, clACL.enAccess.read)
                    'explicitly objects without ACL. Space is "attached"
                Case "Y0"
                    Return clWikiSpace.GetSpace(DataBlock, oItem.Key).CheckRight(Nothing, clACL.enAccess.read)
                Case Else
                    If oItem.Table.ContainsACLColumn Then
                        Dim oAcl As New clACL(DataBlock.QueryRow(oItem).ACL)
                        Return oAcl.CheckRight(SessionInfo.User, clACL.enAccess.read)
                    End If
            End Select
            ' Tables without an ACL column are readable by default.
            Return True
        Catch ex As Exception
            LogException("clSearchEngine", "CheckReadAccess", ex)
            Return False
        End Try
    End Function

End Class
