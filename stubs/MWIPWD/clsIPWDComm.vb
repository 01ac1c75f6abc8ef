' Stand-in for the outside cipher library MWIPWD, which can't be had here. Only the members the
' library calls; it holds no working decoder.
Public Class clsIPWDComm
End Class
