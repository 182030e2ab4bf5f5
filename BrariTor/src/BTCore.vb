Option Strict Off
Option Explicit On

Module BTCore
  'Basic Common code
  Public cCN As clsCN                      'Declared Object Clsss version of which we are using
  ''' <summary>
  ''' Typed as Object, so calls on it are bound at run time.
  ''' </summary>
  Public cCNN As Object                    'Declared Object Clsss version of which we are using
  Public cINI As clsIni = New clsIni       'Declared Object of the INI class used for initialization of variables
  Public cFrmBTErr As New frmBTErr
  Public fNetworkError As frmNetworkError
End Module
