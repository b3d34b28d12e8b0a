<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers
    ''' <summary>Runs action and returns the titles of the message boxes it showed, each closed by a timer.</summary>
    Function BoxesShownBy(ByVal action As Action) As List(Of String)
        Dim titles As New List(Of String)
        Using closer As New System.Windows.Forms.Timer With {.Interval = 20}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            titles.Add(box.Text)
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
        Return titles
    End Function

    ''' <summary>Waits up to five seconds for condition; returns whether it came true.</summary>
    Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If clock.ElapsedMilliseconds > 5000 Then Return False
            Thread.Sleep(5)
        Loop
        Return True
    End Function
End Module
