''' <summary>Business validation of the arrears, policy plan and premium collection screens; they
''' create it and call no member.</summary>
Public Class clsDALBusnValidation
End Class
