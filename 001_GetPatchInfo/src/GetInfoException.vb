Public Class GetInfoException : Inherits Exception
   '''<summary>Creates a new instance of the GetInfoException class.</summary>
   ''' <param name="exitCode">The exit code.</param>
   ''' <param name="msg">The exception message.</param>
   Public Sub New(ByVal exitCode As Integer, ByVal msg As String)
      _exitCode = exitCode
      ' The message is kept here rather than passed to the base constructor, so Message and
      ' ToString are overridden to return it.
      _message = msg
   End Sub

   '''<summary>Returns the exit code.</summary>
   Public ReadOnly Property ExitCode() As Integer
      Get
         Return _exitCode
      End Get
   End Property
   '''<summary>Returns the exception message.</summary>
   Public Overrides ReadOnly Property Message() As String
      Get
         Return _message
      End Get
   End Property

   '''<summary>Returns the exception message.</summary>
   Public Overrides Function ToString() As String
      ' Yields only the message, with no type name or stack trace.
      Return _message
   End Function

   '''<summary>The exit code.</summary>
   Private _exitCode As Integer
   '''<summary>The exception message.</summary>
   Private _message As String

End Class 'GetInfoException
