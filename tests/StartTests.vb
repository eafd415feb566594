''' <summary>
''' Feeds the updater malformed command lines: a single field, or "yes" in a numeric field, brings
''' up a message that OK ends, while three fields end it with no click.
''' </summary>
Public Class StartTests
    <Theory>
    <InlineData("just one field", "Can not be run seperately!")>
    <InlineData("*a*b*c*d*e*f*g*1.0.0.0*yes*0*", "Wrong Parameters!")>
    Public Sub WrongCommandLine_SaysSo_AndOkEnds(commandLine As String, message As String)
        Using run As New UpdaterRun(commandLine)
            Assert.Equal(message, run.ScreenShows(message))
            run.Click("OK")
            Assert.True(run.Ended())
        End Using
    End Sub

    <Fact>
    Public Sub AnotherCountOfFields_EndsAtOnce()
        Using run As New UpdaterRun("*a*b*c")
            Assert.True(run.Ended())
        End Using
    End Sub
End Class
