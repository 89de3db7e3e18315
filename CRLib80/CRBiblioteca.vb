''' <summary>The product's common library. src/ only creates it, so it holds no members.</summary>
Public Class CRBiblioteca
End Class
