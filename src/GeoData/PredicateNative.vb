' Declares the native incircle routine, called with the Cdecl convention, which takes four
' coordinate arrays and returns a double, alongside a shared call counter.
Imports System.Runtime.InteropServices

Namespace GeoData
    Friend Module PredicateNative
        <DllImport("ETSPredicates.dll", CallingConvention:=CallingConvention.Cdecl,
                   SetLastError:=True, EntryPoint:="incircle")>
        Public Function InCircle(p0 As Double(),
                            p1 As Double(),
                            p2 As Double(),
                            p3 As Double()) As Double
        End Function
        Public _callCount As Long = 0
    End Module
End Namespace
