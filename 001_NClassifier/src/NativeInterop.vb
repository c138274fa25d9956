' Declares the managed delegate signatures used to call functions of a native library, plus a
' session object that loads the library and opens a session on it. Each delegate fixes the
' parameter types, their order and the string marshaling for one native call shape, and many
' shapes begin with an Integer handle for a segment or image. LibrarySession builds the library
' wrapper from a path. Only when a module handle was obtained does it invoke cnk for a session
' handle and pass that handle to dms. The wrapper also calls dms without arguments from its
' finalizer.
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class NativeInterop
    Partial Public NotInheritable Class KernelLibrary
        ''' <summary>
        ''' Runs on the finalizer thread when the garbage collector reclaims the wrapper, at a time
        ''' that cannot be predicted. It calls dms with no arguments.
        ''' </summary>
        Protected Overrides Sub Finalize()
            dms()
        End Sub
        ''' <summary>
        ''' Delegate names loosely encode the return type followed by the parameter types: Int,
        ''' Double or Ptr for the return, then I, D, Str or Ptr for parameters, with a digit for
        ''' repeats. The count does not always include the leading handle: ProcIntDDD takes four
        ''' parameters and ProcIntI5 takes five. Read the parameter list, not the name, before
        ''' binding a native export.
        ''' </summary>
        Friend Delegate Function ProcIntDDD(ByVal image As Integer, ByVal scaleFactor As Double, ByVal pixelNoiseLim As Double, ByVal noiseSizeLim As Double) As Integer
        Friend Delegate Function ProcIntII(ByVal image As Integer, ByVal optionKeyword As Integer) As Integer
        ''' <summary>
        ''' Six Doubles follow the handle and there are no Integer options. Here the suffix D6
        ''' counts only the Doubles.
        ''' </summary>
        Friend Delegate Function ProcIntD6(ByVal image As Integer, ByVal constWidth As Double, ByVal constHeight As Double, ByVal font As Double, ByVal lowercasex As Double, ByVal lowercasea As Double, ByVal uppercasex As Double) As Integer
        ''' <summary>
        ''' LPWStr marshals the String as a null-terminated UTF-16 pointer that is valid only for
        ''' the duration of the call. The native side must copy the text if it keeps it.
        ''' </summary>
        Friend Delegate Function ProcIntStrI(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String, ByVal value As Integer) As Integer
        Friend Delegate Function ProcIntStrStr(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal value As String) As Integer
        Friend Delegate Function ProcIntIIStr(ByVal seg As Integer, ByVal index As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String) As Integer
        Friend Delegate Function ProcIntStrIII(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal value1 As Integer, ByVal value2 As Integer, ByVal value3 As Integer) As Integer
        ''' <summary>
        ''' The data IntPtr is passed as a raw address, with its length in dataLength. The caller
        ''' owns that memory and must keep it valid until the call returns.
        ''' </summary>
        Friend Delegate Function ProcIntPtrI(ByVal image As Integer, ByVal data As IntPtr, ByVal dataLength As Integer) As Integer
        Friend Delegate Function ProcIntStr(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String) As Integer
        Friend Delegate Function ProcIntDD(ByVal seg As Integer, ByVal value1 As Double, ByVal value2 As Double) As Integer
        ''' <summary>
        ''' The Integer mode sits between the four coordinates and the name, and flags comes last.
        ''' Moving a Double past an Integer changes the argument layout of the call.
        ''' </summary>
        Friend Delegate Function ProcIntDDDDIStrI(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal mode As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal flags As Integer) As Integer
        Friend Delegate Function ProcIntDDDDII(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal mode As Integer, ByVal flags As Integer) As Integer
        ''' <summary>
        ''' Ten parameters mix Doubles, a string and Integers. threshold is the only Double after
        ''' the name.
        ''' </summary>
        Friend Delegate Function ProcIntDDDDStrIDII(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer, ByVal threshold As Double, ByVal flags As Integer, ByVal options As Integer) As Integer
        Friend Delegate Function ProcIntDDDDStrI(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer) As Integer
        Friend Delegate Function ProcIntIStrI(ByVal image As Integer, ByVal tableHeight As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal flags As Integer) As Integer
        Friend Delegate Function ProcIntIStrID(ByVal seg As Integer, ByVal index As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer, ByVal value As Double) As Integer
        ''' <summary>
        ''' Ten Doubles follow the name and come before a final Integer. The suffix D9 undercounts
        ''' them, so trust the parameter list.
        ''' </summary>
        Friend Delegate Function ProcIntStrD9I(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal value1 As Double, ByVal value2 As Double, ByVal value3 As Double, ByVal value4 As Double, ByVal value5 As Double, ByVal value6 As Double, ByVal value7 As Double, ByVal value8 As Double, ByVal value9 As Double, ByVal value10 As Double, ByVal flags As Integer) As Integer
        Friend Delegate Function ProcIntIIStr2(ByVal seg As Integer, ByVal mode As Integer, ByVal file As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As Integer
        Friend Delegate Function ProcIntStrIIIStr(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer, ByVal image1 As Integer, ByVal image2 As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String) As Integer
        ''' <summary>
        ''' Takes three Integers and a raw pointer. The pointer is not marshalled, so the buffer it
        ''' refers to must stay valid while the native function runs.
        ''' </summary>
        Friend Delegate Function ProcIntIIPtr(ByVal image As Integer, ByVal parameter As Integer, ByVal imageTable As Integer, ByVal data As IntPtr) As Integer
        ''' <summary>
        ''' Unlike most string parameters here, name has no MarshalAs attribute, so it gets the
        ''' default delegate string marshaling instead of LPWStr. The IntPtr return is not
        ''' converted, so the caller reads the returned memory itself.
        ''' </summary>
        Friend Delegate Function ProcPtrStrI(ByVal seg As Integer, ByVal name As String, ByVal flags As Integer) As IntPtr
        Friend Delegate Function ProcIntDDDDIDI(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal mode As Integer, ByVal threshold As Double, ByVal flags As Integer) As Integer
        ''' <summary>
        ''' Fourteen parameters are bound by position. Swapping the two strings or any two Doubles
        ''' would pass wrong values without any marshaling error.
        ''' </summary>
        Friend Delegate Function ProcIntDDIDDDDStrStrDDDI(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, ByVal mode As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String, ByVal value1 As Double, ByVal value2 As Double, ByVal value3 As Double, ByVal flags As Integer) As Integer
        Friend Delegate Function ProcIntIIIIStr(ByVal seg As Integer, ByVal x As Integer, ByVal y As Integer, ByVal mode As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String) As Integer
        Friend Delegate Function ProcIntStrIStr(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String) As Integer
        Friend Delegate Function ProcIntStrD4I(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal inverse As Integer) As Integer
        ''' <summary>
        ''' ProcIntIID4 puts mode before the four coordinates, while ProcIntD4I puts mode after
        ''' them. The two shapes are not interchangeable.
        ''' </summary>
        Friend Delegate Function ProcIntIID4(ByVal seg As Integer, ByVal mode As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Integer
        ''' <summary>
        ''' Two raw pointers for image and mask data follow the Integer handle. Both buffers stay
        ''' owned by the caller.
        ''' </summary>
        Friend Delegate Function ProcIntPtrPtrI(ByVal imageOfBackground As Integer, ByVal image As IntPtr, ByVal mask As IntPtr, ByVal mode As Integer) As Integer
        Friend Delegate Function ProcIntIDDD(ByVal image As Integer, ByVal mode As Integer, ByVal value1 As Double, ByVal value2 As Double, ByVal value3 As Double) As Integer
        Friend Delegate Function ProcIntIDIDD(ByVal image As Integer, ByVal mode As Integer, ByVal angle As Double, ByVal flags As Integer, ByVal x As Double, ByVal y As Double) As Integer
        Friend Delegate Function ProcIntIIID8(ByVal seg As Integer, ByVal image As Integer, ByVal mode As Integer, ByVal value1 As Double, ByVal value2 As Double, ByVal value3 As Double, ByVal value4 As Double, ByVal value5 As Double, ByVal value6 As Double, ByVal value7 As Double, ByVal value8 As Double) As Integer
        Friend Delegate Function ProcIntIIID(ByVal seg As Integer, ByVal image As Integer, ByVal mode As Integer, ByVal value As Double) As Integer
        Friend Delegate Function ProcIntStrD(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal value As Double) As Integer
        Friend Delegate Function ProcIntIStrD(ByVal seg As Integer, ByVal image As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal value As Double) As Integer
        ''' <summary>
        ''' Seven Integers in total. As with ProcIntI3, the digit counts the Integers after the
        ''' leading handle.
        ''' </summary>
        Friend Delegate Function ProcIntI6(ByVal seg As Integer, ByVal value1 As Integer, ByVal value2 As Integer, ByVal value3 As Integer, ByVal value4 As Integer, ByVal value5 As Integer, ByVal value6 As Integer) As Integer
        Friend Delegate Function ProcIntStrStrI(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal value As String, ByVal flags As Integer) As Integer
        ''' <summary>
        ''' The smallest handle-based shape: one Integer goes in and one Integer comes out.
        ''' </summary>
        Friend Delegate Function ProcInt(ByVal seg As Integer) As Integer
        Friend Delegate Function ProcIntD(ByVal seg As Integer, ByVal value As Double) As Integer
        Friend Delegate Function ProcIntStrStrII(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal value As String, ByVal flags As Integer, ByVal mode As Integer) As Integer
        Friend Delegate Function ProcIntII2(ByVal seg As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Friend Delegate Function ProcIntI3(ByVal seg As Integer, ByVal value1 As Integer, ByVal value2 As Integer, ByVal value3 As Integer) As Integer
        ''' <summary>
        ''' Returns an unmarshalled pointer for an index under the handle. Converting it to a string
        ''' or structure is up to the caller, and the marshaller never frees it.
        ''' </summary>
        Friend Delegate Function ProcPtrII(ByVal seg As Integer, ByVal index As Integer) As IntPtr
        Friend Delegate Function ProcIntIID(ByVal imageHandle As Integer, ByVal index As Integer, ByVal value As Double) As Integer
        Friend Delegate Function ProcIntD8(ByVal seg As Integer, ByVal value1 As Double, ByVal value2 As Double, ByVal value3 As Double, ByVal value4 As Double, ByVal value5 As Double, ByVal value6 As Double, ByVal value7 As Double, ByVal value8 As Double) As Integer
        ''' <summary>
        ''' recHandle is passed as an address unchanged, so the native side sees the pointer, not a
        ''' copy of what it points to.
        ''' </summary>
        Friend Delegate Function ProcIntIPtr(ByVal seg As Integer, ByVal index As Integer, ByVal recHandle As IntPtr) As Integer
        ''' <summary>
        ''' bDupUpDown is declared Integer, so the flag crosses as a 32-bit value that is zero or
        ''' nonzero, matching a native int rather than a one-byte bool.
        ''' </summary>
        Friend Delegate Function ProcIntIIDI(ByVal seg As Integer, ByVal image As Integer, ByVal nValue As Integer, ByVal value As Double, ByVal bDupUpDown As Integer) As Integer
        Friend Delegate Function ProcIntI5D4(ByVal seg As Integer, ByVal image As Integer, ByVal x As Integer, ByVal y As Integer, ByVal mode As Integer, ByVal value1 As Double, ByVal value2 As Double, ByVal value3 As Double, ByVal value4 As Double) As Integer
        ''' <summary>
        ''' Types here follow position, not names: MaxFontSize and affectAllFields are Doubles,
        ''' while MinFontSize is an Integer. Callers must supply values of those types in exactly
        ''' this order.
        ''' </summary>
        Friend Delegate Function ProcIntIStrIIID4I(ByVal seg As Integer, ByVal image As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal LblName As String, ByVal FieldNumber As Integer, ByVal PrecisionItem As Integer, ByVal MinFontSize As Integer, ByVal MaxFontSize As Double, ByVal MinConfidence As Double, ByVal MinRatioBestVsSecond As Double, ByVal affectAllFields As Double, ByVal bUseBlobAlgorithm As Integer) As Integer
        ''' <summary>
        ''' xres is an Integer but yres is a Double, so a caller passing both resolutions must
        ''' convert each one separately to fit this layout.
        ''' </summary>
        Friend Delegate Function ProcIntIIID3(ByVal seg As Integer, ByVal image As Integer, ByVal xres As Integer, ByVal yres As Double, ByVal qx As Double, ByVal qy As Double) As Integer
        ''' <summary>
        ''' The only shape here with no parameters at all; it returns a single Integer.
        ''' </summary>
        Friend Delegate Function ProcInt0() As Integer
        Friend Delegate Function ProcIntI4D4(ByVal seg As Integer, ByVal image As Integer, ByVal mode As Integer, ByVal flags As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Integer
        Friend Delegate Function ProcIntI4D5(ByVal seg As Integer, ByVal image As Integer, ByVal action As Integer, ByVal color As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal fringeWidth As Double) As Integer

        Friend Delegate Function ProcPtrI3(ByVal seg As Integer, ByVal image As Integer, ByVal mode As Integer) As IntPtr
        Friend Delegate Function ProcPtrI4(ByVal seg As Integer, ByVal image As Integer, ByVal mode As Integer, ByVal index As Integer) As IntPtr
        ''' <summary>
        ''' ProcPtrI4 and ProcPtrI4Second differ only in whether mode comes before index or after
        ''' it. Binding an export to the wrong one swaps those two arguments with no error.
        ''' </summary>
        Friend Delegate Function ProcPtrI4Second(ByVal seg As Integer, ByVal image As Integer, ByVal index As Integer, ByVal mode As Integer) As IntPtr
        Friend Delegate Function ProcDoubleI5(ByVal seg As Integer, ByVal image As Integer, ByVal color_index As Integer, ByVal color_alpha As Integer, ByVal mode As Integer) As Double
        ''' <summary>
        ''' image, mode and x are Integers, followed by four Doubles beginning with y.
        ''' </summary>
        Friend Delegate Function ProcIntIIID4(ByVal image As Integer, ByVal mode As Integer, ByVal x As Integer, ByVal y As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal value As Double) As Integer
        ''' <summary>
        ''' numseps, ascPitch and mode are declared Double, so callers pass them as 8-byte
        ''' floating-point values.
        ''' </summary>
        Friend Delegate Function ProcIntI6D3(ByVal handle As Integer, ByVal AddSepar As Integer, ByVal szwidth As Integer, ByVal szheight As Integer, ByVal searchdist As Integer, ByVal inscan As Integer, ByVal numseps As Double, ByVal ascPitch As Double, ByVal mode As Double) As Integer
        Friend Delegate Function ProcIntI6D4(ByVal seg As Integer, ByVal DoConvert As Integer, ByVal useRunLength As Integer, ByVal Convert50 As Integer, ByVal preserveinv As Integer, ByVal reportdust As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Integer
        ''' <summary>
        ''' Five Integer switches come before four Doubles. Each switch crosses as a 32-bit value,
        ''' so any nonzero Integer reaches the native code unchanged.
        ''' </summary>
        Friend Delegate Function ProcIntI7D4(ByVal seg As Integer, ByVal image As Integer, ByVal AutoConvert As Integer, ByVal Consolidate As Integer, ByVal ExcludeVoid As Integer, ByVal FlattenDust As Integer, ByVal SharpenLine As Integer, ByVal CloseFill As Double, ByVal thcon As Double, ByVal thbin As Double, ByVal level As Double) As Integer
        Friend Delegate Function ProcIntI7D3(ByVal image As Integer, ByVal AutoConvert As Integer, ByVal ExcludeVoid As Integer, ByVal FlattenDust As Integer, ByVal UseNoise As Integer, ByVal NoiseBlock As Integer, ByVal convertlevel As Integer, ByVal thcon As Double, ByVal threshold As Double, ByVal level As Double) As Integer
        Friend Delegate Function ProcIntI7D(ByVal seg As Integer, ByVal Gray As Integer, ByVal Otsu As Integer, ByVal Consolid As Integer, ByVal mode As Integer, ByVal Smooth As Integer, ByVal Dust As Integer, ByVal level As Double) As Integer
        ''' <summary>
        ''' Five Integer settings are followed by a Double threshold, all passed by value. Nothing
        ''' is returned through the parameters.
        ''' </summary>
        Friend Delegate Function ProcIntI6D(ByVal seg As Integer, ByVal Mode As Integer, ByVal Scale As Integer, ByVal Width As Integer, ByVal Gap As Integer, ByVal Break As Integer, ByVal threshold As Double) As Integer
        Friend Delegate Function ProcIntI5(ByVal image As Integer, ByVal point1 As Integer, ByVal point2 As Integer, ByVal point3 As Integer, ByVal point4 As Integer) As Integer
        Friend Delegate Function ProcPtrIIStr(ByVal image As Integer, ByVal image2 As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal format As String) As IntPtr
        Friend Delegate Function ProcPtrI3Second(ByVal seg As Integer, ByVal image As Integer, ByVal DocHandle As Integer) As IntPtr
        ''' <summary>
        ''' Unlike ProcIntPtrI, no length parameter accompanies the data pointer.
        ''' </summary>
        Friend Delegate Function ProcIntI4Ptr(ByVal image As Integer, ByVal compressionType As Integer, ByVal inputFormat As Integer, ByVal value As Integer, ByVal data As IntPtr) As Integer
        Friend Delegate Function ProcDoubleI3(ByVal image As Integer, ByVal actionType As Integer, ByVal param As Integer) As Double
        ''' <summary>
        ''' logfile is marshalled as UTF-16. An empty String arrives as an empty native string,
        ''' while Nothing arrives as a null pointer.
        ''' </summary>
        Friend Delegate Function ProcIntI5Str(ByVal image1 As Integer, ByVal image2 As Integer, ByVal mode As Integer, ByVal keep1 As Integer, ByVal keep2 As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal logfile As String) As Integer
        Friend Delegate Function ProcPtrI5(ByVal image As Integer, ByVal Maximum As Integer, ByVal Mode As Integer, ByVal StartIndex As Integer, ByVal Scale As Integer) As IntPtr
        Friend Delegate Function ProcIntI4D(ByVal seg As Integer, ByVal image As Integer, ByVal action As Integer, ByVal color As Integer, ByVal value As Double) As Integer
        ''' <summary>
        ''' ProcIntStrD3 and ProcIntStrD share their layout up to the first Double. Each export
        ''' still needs the shape with exactly the number of Doubles it reads.
        ''' </summary>
        Friend Delegate Function ProcIntStrD3(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal value1 As Double, ByVal value2 As Double, ByVal value3 As Double) As Integer
        ''' <summary>
        ''' All nine strings after the handle are LPWStr, including the coordinate-style ones. Any
        ''' numeric values must be formatted as text before the call.
        ''' </summary>
        Friend Delegate Function ProcIntStr9(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal text As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pkinfoX1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pkinfoY1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pkinfoX2 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pkinfoY2 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal avgCW As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal ascPitch As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal avgCH As String) As Integer
        ''' <summary>
        ''' dir has no MarshalAs attribute, so it gets the default delegate string marshaling. img
        ''' is a raw pointer passed alongside width and height, and the caller keeps it valid for
        ''' the call.
        ''' </summary>
        Friend Delegate Function ProcIntStrPtrII(ByVal seg As Integer, ByVal dir As String, ByVal img As IntPtr, ByVal width As Integer, ByVal height As Integer) As Integer
        Friend Delegate Function ProcIntIStr2(ByVal seg As Integer, ByVal image As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal fileName As String) As Integer
        Friend Delegate Function ProcIntIIDD(ByVal seg As Integer, ByVal image As Integer, ByVal mode As Integer, ByVal avgLW As Double, ByVal value As Double) As Integer
        Friend Delegate Function ProcIntD4(ByVal seg As Integer, ByVal left As Double, ByVal top As Double, ByVal width As Double, ByVal height As Double) As Integer
        Friend Delegate Function ProcIntD5II(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal value As Double, ByVal mode As Integer, ByVal flags As Integer) As Integer
        ''' <summary>
        ''' Three UTF-16 strings follow the handle. Nothing for any of them reaches the native side
        ''' as a null pointer.
        ''' </summary>
        Friend Delegate Function ProcIntStr3(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal charText As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal name2 As String) As Integer

        Friend Delegate Function ProcIntD4StrII(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer, ByVal flags As Integer) As Integer
        Friend Delegate Function ProcIntD4I(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal mode As Integer) As Integer
        Friend Delegate Function ProcIntD3I(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, ByVal value As Double, ByVal majorColor As Integer) As Integer
        Friend Delegate Function ProcIntD3StrIII(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, ByVal value As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer, ByVal flags As Integer, ByVal majorColor As Integer) As Integer
        Friend Delegate Function ProcIntD6II(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal maxnoise As Double, ByVal maxdust As Double, ByVal level As Integer, ByVal numcolumns As Integer) As Integer
        ''' <summary>
        ''' Returns a raw pointer; nothing is copied or freed when the call returns.
        ''' </summary>
        Friend Delegate Function ProcPtrD4Str(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As IntPtr
        Friend Delegate Function ProcIntD3Str(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, ByVal value As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As Integer
        Friend Delegate Function ProcIntDDStr2(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal value As String) As Integer
        ''' <summary>
        ''' ProcIntDDStrI ends with an Integer, while ProcIntDDStr2 ends with a second string. The
        ''' type of the last argument tells them apart.
        ''' </summary>
        Friend Delegate Function ProcIntDDStrI(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer) As Integer
        ''' <summary>
        ''' image is declared Double here, so a handle passed through this shape is converted to
        ''' floating point before the call.
        ''' </summary>
        Friend Delegate Function ProcIntD5I(ByVal seg As Integer, ByVal image As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal group_index As Integer) As Integer
        Friend Delegate Function ProcIntID5(ByVal seg As Integer, ByVal index As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal CW As Double) As Integer
        Friend Delegate Function ProcIntD5(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal value As Double) As Integer
        Friend Delegate Function ProcIntD5StrI(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal thickness As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal color As String, ByVal bWholeLine As Integer) As Integer
        Friend Delegate Function ProcIntD3Str2(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, ByVal value As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal file As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal destination As String) As Integer
        Friend Delegate Function ProcDoubleIIDDDII(ByVal seg As Integer, ByVal image As Integer, ByVal DustX As Double, ByVal DustY As Double, ByVal DustWeight As Double, ByVal DustDetail As Integer, ByVal RemoveVoidWhenScaleSmaller As Integer) As Double
        Friend Delegate Function ProcIntDDStr(ByVal seg As Integer, ByVal x As Double, ByVal y As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal file As String) As Integer
        Friend Delegate Function ProcIntI9(ByVal seg As Integer, ByVal image As Integer, ByVal backgroundType As Integer, ByVal left As Integer, ByVal top As Integer, ByVal depth As Integer, ByVal threshold As Integer, ByVal action As Integer, ByVal flags As Integer) As Integer
        Friend Delegate Function ProcIntStr4II(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal name2 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal name3 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal name4 As String, ByVal mode As Integer, ByVal flags As Integer) As Integer
        Friend Delegate Function ProcPtrStrStrI(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal groupName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal storageType As Integer) As IntPtr
        ''' <summary>
        ''' All four strings, pass included, are marshalled as UTF-16 pointers that are valid only
        ''' during the call.
        ''' </summary>
        Friend Delegate Function ProcIntStr4(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal interpreter As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal user As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pass As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal db As String) As Integer
        ''' <summary>
        ''' Returns a raw pointer chosen by two strings and two Integers. The marshaller neither
        ''' copies nor frees the returned memory.
        ''' </summary>
        Friend Delegate Function ProcPtrStrStrII(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal actionType As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal actionTypeValue As String, ByVal mode As Integer, ByVal flags As Integer) As IntPtr
        ''' <summary>
        ''' Has the same types as ProcPtrStrI but marks its string LPWStr, so the two send the text
        ''' in different native encodings.
        ''' </summary>
        Friend Delegate Function ProcPtrStrI2(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal nameList As String, ByVal flags As Integer) As IntPtr
        Friend Delegate Function ProcIntD4I3(ByVal seg As Integer, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal mode As Integer, ByVal found As Integer, ByVal bit16 As Integer) As Integer
        Friend Delegate Function ProcPtrI(ByVal track As Integer) As IntPtr
        ''' <summary>
        ''' ProcPtrII and ProcPtrII2 have identical signatures but are distinct delegate types. A
        ''' value of one cannot be assigned to the other.
        ''' </summary>
        Friend Delegate Function ProcPtrII2(ByVal seg As Integer, ByVal index As Integer) As IntPtr
        Friend Delegate Function ProcDoubleI4(ByVal seg As Integer, ByVal actionType As Integer, ByVal index As Integer, ByVal param As Integer) As Double
        Friend Delegate Function ProcPtrI3c(ByVal seg As Integer, ByVal image As Integer, ByVal location As Integer) As IntPtr
        Friend Delegate Function ProcDoubleDStrI(ByVal seg As Integer, ByVal value As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String, ByVal mode As Integer) As Double
        Friend Delegate Function ProcPtrStr(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal file As String) As IntPtr
        ''' <summary>
        ''' ProcPtrI and ProcPtrI1 have identical signatures. Either can wrap an export that takes
        ''' one Integer and returns a pointer, but managed code treats them as different types.
        ''' </summary>
        Friend Delegate Function ProcPtrI1(ByVal track As Integer) As IntPtr
        Friend Delegate Function ProcPtrStr2(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lang As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal dict As String) As IntPtr
        ''' <summary>
        ''' ProcDoubleII and ProcDoubleI1 return their Double results directly, not through
        ''' pointers.
        ''' </summary>
        Friend Delegate Function ProcDoubleII(ByVal seg As Integer, ByVal image As Integer) As Double
        ''' <summary>
        ''' The second argument is a Double and the third a UTF-16 string, in that order.
        ''' </summary>
        Friend Delegate Function ProcDoubleDStr(ByVal image As Integer, ByVal cmd As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal useAlloca As String) As Double
        Friend Delegate Function ProcIntPtr(ByVal seg As Integer, ByVal data As IntPtr) As Integer
        Friend Delegate Function ProcIntDStr(ByVal seg As Integer, ByVal value As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As Integer
        ''' <summary>
        ''' Returns an IntPtr for a handle and one UTF-16 string, and reading the result is left to
        ''' the caller.
        ''' </summary>
        Friend Delegate Function ProcPtrStr3(ByVal image As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal AddObject As String) As IntPtr
        Friend Delegate Function ProcDoubleI1(ByVal seg As Integer) As Double
        Friend Delegate Function ProcPtrI5Second(ByVal seg As Integer, ByVal image As Integer, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer) As IntPtr
        Friend Delegate Function ProcDoubleStr(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As Double
        Friend Delegate Function ProcPtrDStr2(ByVal seg As Integer, ByVal location As Double, <MarshalAs(UnmanagedType.LPWStr)> ByVal blockType As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As IntPtr
        ''' <summary>
        ''' actionType is a Double here, whereas it is an Integer in ProcDoubleI3 and ProcDoubleI4.
        ''' </summary>
        Friend Delegate Function ProcIntDI(ByVal seg As Integer, ByVal actionType As Double, ByVal param As Integer) As Integer
        Friend Delegate Function ProcIntStrII(ByVal seg As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal action As String, ByVal left As Integer, ByVal top As Integer) As Integer
        Friend Delegate Function ProcIntPtrStr(ByVal seg As Integer, ByVal data As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal name As String) As Integer
        ''' <summary>
        ''' Six Integers in total, the same types as ProcIntI6. The two differ only in parameter
        ''' names, which the marshaller ignores.
        ''' </summary>
        Friend Delegate Function ProcIntI6Second(ByVal seg As Integer, ByVal image As Integer, ByVal index As Integer, ByVal value1 As Integer, ByVal value2 As Integer, ByVal value3 As Integer) As Integer

    End Class
    ''' <summary>
    ''' Holds one library wrapper and one native session handle for the lifetime of the object.
    ''' </summary>
    Public NotInheritable Class LibrarySession
        ''' <summary>
        ''' When no module handle was obtained, _sessionHandle stays 0 and _library becomes Nothing.
        ''' Together the two fields show whether a session exists.
        ''' </summary>
        Private _library As NativeInterop.KernelLibrary = Nothing, _sessionHandle As Integer = 0
        Public Sub New(ByVal libraryPath As String)
            _library = New NativeInterop.KernelLibrary(libraryPath)
            ' Only a nonzero module handle leads to the cnk and dms calls; otherwise no native
            ' function is invoked here.
            If _library.ModuleHandle <> IntPtr.Zero Then
                ' cnk takes no arguments, and its Integer result becomes the session handle passed
                ' on to dms.
                _sessionHandle = _library.cnk.Invoke()
                ' Must come after cnk because it receives the handle that call returned.
                _library.dms(_sessionHandle)
            Else
                ' Dropping the reference leaves the wrapper to the garbage collector, whose
                ' finalizer still calls dms with no arguments.
                _library = Nothing
            End If
        End Sub

    End Class
End Class
