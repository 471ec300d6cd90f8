Namespace Global.SBSTools
    ''' <summary>
    ''' Key and value pairs kept in the order their keys were first put.
    ''' </summary>
    Public Class CollectionVars
        Private mKeys As New List(Of String)
        Private mValues As New List(Of String)

        ' The name is not used; the helpers pass "".
        Public Sub New(ByVal AName As String)
        End Sub

        ''' <summary>
        ''' Adds the pair, or gives a key already held the new value in place.
        ''' </summary>
        Public Sub Put(ByVal AValue As String, ByVal AKey As String)
            Dim i As Integer
            i = mKeys.IndexOf(AKey)
            If i >= 0 Then
                mValues(i) = AValue
            Else
                mKeys.Add(AKey)
                mValues.Add(AValue)
            End If
        End Sub

        Public ReadOnly Property Countx As Integer
            Get
                Return mKeys.Count
            End Get
        End Property

        Public Function GetItemVal(ByVal AIndex As Integer) As String
            Return mValues(AIndex)
        End Function

        Public Function GetItemKey(ByVal AIndex As Integer) As String
            Return mKeys(AIndex)
        End Function
    End Class
End Namespace
