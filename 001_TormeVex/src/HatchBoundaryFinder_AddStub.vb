Imports MainClassLibrary

Partial Public Class HatchBoundaryFinder

    ''' <summary>
    ''' Adds the stub to the open or closed list unless one with the same point set is already
    ''' there. Returns False for a duplicate and adds nothing.
    ''' </summary>
    Private Function AddStub(ByVal stb1 As Stub, ByVal isOpen As Boolean) As Boolean

        'test for existing

        Dim s2 As String = ""
        Dim nuPointList As New List(Of Vector2d)()
        Dim stubTest As Stub

        If isOpen Then

            Dim stb0 As Stub

            Dim ndx As Integer = 0
            Do While ndx < stubsOpen.Count - 1
                stb0 = stubsOpen(ndx)
                If stb0.points.Count <> stb1.points.Count Then
                    'continue
                Else
                    Dim ok As Boolean = True
                    For i As Integer = 0 To stb0.points.Count - 1
                        If stb1.points(i) Is stb0.points(i) Then
                            'continue
                        ElseIf stb1.points.Contains(stb0.points(i)) Then
                            'continue
                        Else
                            ok = False
                            Exit For
                        End If
                    Next
                    If ok Then
                        Return False
                    End If
                End If
                ndx += 1
            Loop

        End If

        Dim ndx0 As Integer = 0

        ' Even an open stub is rejected when its points match an existing closed loop.
        Do While ndx0 < stubsClosed.Count

            stubTest = stubsClosed(ndx0)
            If stubTest.points.Count <> stb1.points.Count Then
                'continue
            Else
                Dim ok As Boolean = True
                ' Order is ignored: a point matches wherever it sits in stb1, so the same loop
                ' started elsewhere or traced backwards counts as a duplicate.
                For i As Integer = 0 To stubTest.points.Count - 1
                    If stb1.points(i) Is stubTest.points(i) Then
                        'continue
                    ElseIf stb1.points.Contains(stubTest.points(i)) Then
                        'continue
                    Else
                        ok = False
                        Exit For
                    End If
                Next
                If ok Then
                    Return False
                End If
            End If

            ndx0 += 1

        Loop

        If isOpen Then
            stubsOpen.Add(stb1)
        Else
            stubsClosed.Add(stb1)
        End If

        Return True

    End Function

End Class
