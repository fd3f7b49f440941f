' Assigns each named error code a fixed HRESULT value and wraps a chosen code in an ErrorWrapper,
' which COM interop passes to the caller as an error value rather than a plain number.
Imports System.Runtime.InteropServices

Friend Module ExcelFunctions

    Public Enum CVErrEnum
        ErrDiv0 = &H800A07D7
        ErrNA = &H800A07FA
        ErrName = &H800A07ED
        ErrNull = &H800A07D0
        ErrNum = &H800A07F4
        ErrRef = &H800A07E7
        ErrValue = &H800A07DF
    End Enum

    Public Function CVErr(ByVal whichCVErr As CVErrEnum) As ErrorWrapper
        CVErr = New ErrorWrapper(whichCVErr)
    End Function

End Module
