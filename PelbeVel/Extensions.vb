Namespace Extensions
    ''' <summary>
    ''' Home of the PelbeVel.Extensions namespace that NSSnmpInfo imports; it holds no members yet.
    ''' </summary>
    Public Module PelbeVelExtensions
    End Module
End Namespace
