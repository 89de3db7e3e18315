'+---------------------------------------------------------------------------
'| Stand-in for the VB6 migration support library, which can't be had here.
'| Only what src/ uses: the VB6Object attribute, VB6Methods.DoEvents6 and
'| VisualBasic6_Support.EnsureVB6LibraryInitialization.
'+---------------------------------------------------------------------------
''' <summary>Marks a class with the ProgId it had under COM.</summary>
<AttributeUsage(AttributeTargets.Class)> Public Class VB6Object
    Inherits Attribute
    Public ReadOnly Property ProgId As String
    Public Sub New(ByVal pProgId As String)
        ProgId = pProgId
    End Sub
End Class

Public Class VB6Methods
    ''' <summary>Lets other work run by yielding the thread (no Windows Forms here).</summary>
    Public Shared Sub DoEvents6()
        Threading.Thread.Yield()
    End Sub
End Class

Public Module VisualBasic6_Support
    ''' <summary>The stand-in has nothing to initialise.</summary>
    Public Sub EnsureVB6LibraryInitialization()
    End Sub
End Module
