''' <summary>
''' The designer places this form off screen at -10000,-10000 with no taskbar entry. Its handle must
''' exist before either method is called, or Invoke and BeginInvoke throw.
''' </summary>
Public Class frmGuiThreadAction


#Region "Public Methods"
  ''' <summary>
  ''' This method does a BeginInvoke in the MainWindow, so any call of the delegate
  ''' will run in the thread GUI. So it is save to change the GUI from inside the delegate.
  ''' </summary>
  ''' <param name="dlgt">The delegate to start.</param>
  ''' <param name="args">The args for the delegate could be null if the delegate have no args.</param>
  ''' <returns>A reference which can be used to check the state of the delegate.</returns>
  ''' <remarks></remarks>
  Public Function GuiThreadBeginInvoke(ByVal dlgt As [Delegate], ByVal args() As Object) As IAsyncResult
    Dim retVal As IAsyncResult = Nothing

    ' A Nothing array selects the overload without arguments, for delegates that take none.
    If args Is Nothing Then
      ' Returns at once; the result can be passed to EndInvoke.
      retVal = MyBase.BeginInvoke(dlgt)
    Else
      retVal = MyBase.BeginInvoke(dlgt, args)
    End If

    Return retVal
  End Function

  ''' <summary>
  ''' This method does an Invoke in the MainWindow, so any call of the delegate
  ''' will run in the thread GUI. So it is save to change the GUI from inside the delegate.
  ''' </summary>
  ''' <param name="dlgt">The delegate to start.</param>
  ''' <param name="args">The args for the delegate could be null if the delegate have no args.</param>
  ''' <returns>The return value of the delegate.</returns>
  ''' <remarks></remarks>
  Public Function GuiThreadInvoke(ByVal dlgt As [Delegate], ByVal args() As Object) As Object
    Dim retVal As Object = Nothing

    If args Is Nothing Then
      ' Blocks until the delegate has run on the form's thread; exceptions from the delegate reach
      ' the caller.
      retVal = MyBase.Invoke(dlgt)
    Else
      retVal = MyBase.Invoke(dlgt, args)
    End If

    Return retVal
  End Function

#End Region

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

End Class
