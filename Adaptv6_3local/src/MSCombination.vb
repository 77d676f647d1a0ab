' Groups mission segments into one combination for support checks. It also scores a subset of
' optional segments by summing their benefits.
Imports system.Math
Public Class MSCombination

    Public _msCombinations As New List(Of MissionSegment)()
    Public _isRequired As Boolean = False

    Public Sub New()

    End Sub

    Public Sub Add(ByRef mseg As MissionSegment)
        _msCombinations.Add(mseg)
    End Sub

    ''' <summary>
    ''' Matches by reference, since MissionSegment defines no Equals.
    ''' </summary>
    Public Function Contain(ByRef ms As MissionSegment) As Boolean
        If _msCombinations.Contains(ms) Then
            Return True
        End If
        Return False
    End Function
    Public Function List() As List(Of MissionSegment)
        Return _msCombinations
    End Function
    ''' <summary>
    ''' Flag i selects optMS(i), so optMS must be at least as long as the flags. Example: flags
    ''' [T,F,T] over benefits 5, 2 and 3 give 8.
    ''' </summary>
    Public Shared Function Benefit(ByRef missionsegselect As List(Of Boolean), ByRef optMS As List(Of MissionSegment)) As Integer
        Dim b As Integer = 0
        For pointer As Integer = 0 To missionsegselect.Count - 1
            If missionsegselect(pointer) Then
                Dim ms As MissionSegment = optMS(pointer)
                b += ms.Benefit
            End If
        Next
        Return b
    End Function
End Class
