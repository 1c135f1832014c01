Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the service once a run, as Sub Main does, on a fresh copy of the sample mail store
''' (TestMailStore, from the tests' App.config).
''' </summary>
Public Class TestService
    Private Shared ReadOnly oStartLock As New Object
    Private Shared bStarted As Boolean = False

    Public Shared Sub EnsureStarted()
        SyncLock oStartLock
            If Not bStarted Then
                Dim sStore As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestMailStore")
                If IO.Directory.Exists(sStore) Then
                    IO.Directory.Delete(sStore, True)
                End If
                FileIO.FileSystem.CopyDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleMailStore"), sStore)
                XMPPService.Start()
                bStarted = True
            End If
        End SyncLock
    End Sub
End Class
