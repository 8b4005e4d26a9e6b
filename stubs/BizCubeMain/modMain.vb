' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' modMain: named by draraVelModule's Imports; its template calls bind to draraVel's own modTokens.

Namespace BizCubeMain

    Public Module modMain
    End Module

End Namespace
