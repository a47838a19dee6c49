Imports Xunit

Public Class background_tests
    ''' <summary>
    ''' A zero wait fires at once; each start still runs the action, and it is no longer running after.
    ''' A lost run is rare, hence the many starts.
    ''' </summary>
    <Fact>
    Public Sub zero_delay_runs_its_action_on_every_start()
        Using ran As New Threading.ManualResetEventSlim
            Dim d As New core.background.delay(0, Sub() ran.Set())
            For i = 1 To 30000
                ran.Reset()
                d.start()
                Assert.True(ran.Wait(5000), "the action of start " & i & " never ran")
                Assert.False(d.running)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Locked as universal locks its picture.
    ''' </summary>
    Private Class locked_picture : Inherits core.background.read_write_lock_object
        Public Sub lock()
            lock_for_write()
        End Sub
        Public Sub unlock()
            unlock_for_write()
        End Sub
    End Class

    <Fact>
    Public Sub a_second_writer_waits_and_the_writing_thread_may_lock_again()
        Dim picture As New locked_picture
        picture.lock()
        Dim other = Task.Run(Sub()
                                 picture.lock()
                                 picture.unlock()
                             End Sub)
        Assert.False(other.Wait(300), "a second writer got in while the first held the lock")
        picture.unlock()
        Assert.True(other.Wait(2000))
        ' universal.rotate locks again inside its own lock.
        Assert.True(Task.Run(Sub()
                                 picture.lock() : picture.lock()
                                 picture.unlock() : picture.unlock()
                             End Sub).Wait(2000), "locking again on the writing thread hung")
    End Sub
End Class
