' Lists users in a list box ordered by score, highest first, with equal scores sharing a rank.
' Each score is shown scaled so that MaxScore equals 1000.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Imports System.Collections.Generic

Public Class RankingWindow

    Public Property Misao As String
    Public MaxScore As Integer

    Public Overloads Sub Show(ByVal member As Dictionary(Of String, User))
        Dim sorted As List(Of User) = New List(Of User)
        For Each person In member.Values
            sorted.Add(person)
        Next
        Dim rank = From user In sorted Order By user.Score Descending

        Dim rank_i As Integer = 1
        For i = 0 To rank.Count() - 1
            ' The rank moves to the position only when the score drops, so scores 90, 90, 80 get
            ' ranks 1, 1, 3.
            If i > 0 AndAlso rank(i - 1).Score > rank(i).Score Then
                rank_i = i + 1
            End If
            ' The division is done in floating point and rounded to an Integer, so a score of 45
            ' with MaxScore 60 shows 750; MaxScore must not be zero.
            Dim score As Integer = rank(i).Score / MaxScore * 1000
            RankingListBox.Items.Add(String.Concat(rank_i.ToString(), "位 ", score.ToString(), "点 ", rank(i).Name))
        Next

        MyBase.Show()
    End Sub

End Class
