Option Explicit On
Option Strict On

Imports PWID

Module modGlobalVariables
  ''' <summary>
  ''' Business object of the logbook
  ''' </summary>
  ''' <remarks></remarks>
  Public PWBOLog As IPACTwareLog
  ''' <summary>
  ''' Both may be Nothing; modDebug checks each before use.
  ''' </summary>
  Public PWBOError As IPACTwareErrorHandler


End Module
