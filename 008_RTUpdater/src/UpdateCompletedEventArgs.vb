' Carries an update attempt's outcome to event handlers as four settable properties.
Imports System

Public Class UpdateCompletedEventArgs
    Inherits EventArgs

    Public Property WasSuccessful As Boolean
    Public Property ErrorException As Exception
    Public Property UpdateApplied As Boolean
    Public Property UpdateVersion As Version

    ''' <summary>
    ''' Argument order is success, applied, exception, version, which differs from the order the
    ''' properties are declared in.
    ''' </summary>
    Public Sub New(success As Boolean, applied As Boolean, ex As Exception, version As Version)
        WasSuccessful = success
        UpdateApplied = applied
        ErrorException = ex
        UpdateVersion = version
    End Sub
End Class
