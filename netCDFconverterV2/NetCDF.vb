''' <summary>
''' Bindings to the netCDF C library (netCDF 4.x, netcdf.h), limited to the calls, types and
''' constants this program uses. The library is named netcdf.dll; under Mono on Linux the
''' dllmap in App.config (copied to netCDFconverterV2.exe.config) sends it to libnetcdf.so.19.
''' </summary>
''' <remarks>
''' The private class Native holds the P/Invoke declarations, each matching its C prototype
''' exactly: size_t and ptrdiff_t are marshalled as IntPtr (pointer-sized, so 64 bits on x86_64),
''' size_t* outputs as ByRef IntPtr and size_t/ptrdiff_t arrays as IntPtr(). The public Shared
''' functions below keep the names of the C calls and take the types the callers pass (Integer
''' lengths and Integer() start/count/stride arrays, StringBuilder names); they widen those to
''' the C widths before calling Native.
''' Names and dimension ids are read into buffers sized here and copied into the caller's
''' object, since the callers' buffers may be smaller than what the library writes.
''' Strings go to and from the library as UTF-8 on Mono (CharSet.Ansi) and text attributes are
''' encoded and decoded as UTF-8.
''' </remarks>
Public Class NetCDF

    ''' <summary>NC_NOERR: status returned by every call on success.</summary>
    Public Const NC_NOERR As Integer = 0
    ''' <summary>NC_NOWRITE: nc_open mode for read-only access.</summary>
    Public Const NC_NOWRITE As Integer = &H0

    ''' <summary>External data types (nc_type), with the values of netcdf.h.</summary>
    Public Enum nc_type As Integer
        ''' <summary>signed 1 byte integer</summary>
        NC_BYTE = 1
        ''' <summary>ISO/ASCII character</summary>
        NC_CHAR = 2
        ''' <summary>signed 2 byte integer</summary>
        NC_SHORT = 3
        ''' <summary>signed 4 byte integer</summary>
        NC_INT = 4
        ''' <summary>single precision floating point number</summary>
        NC_FLOAT = 5
        ''' <summary>double precision floating point number</summary>
        NC_DOUBLE = 6
    End Enum

    ''' <summary>Status codes returned by the library (only those the program tests).</summary>
    Public Enum nc_error As Integer
        NC_NOERR = 0
    End Enum

    ''' <summary>nc_create mode flags (only those the program uses).</summary>
    Public Enum nc_flag As Integer
        ''' <summary>Destroy an existing file of the same name.</summary>
        NC_CLOBBER = &H0
    End Enum

    ' Bytes needed for a name written by the library: NC_MAX_NAME (256) plus the terminator.
    Private Const NameBufferBytes As Integer = 256 + 1

    ''' <summary>The C prototypes, one to one. Not for direct use.</summary>
    Private NotInheritable Class Native

        Private Const LibName As String = "netcdf.dll"

        ' int nc_open(const char *path, int mode, int *ncidp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_open(path As String, mode As Integer, ByRef ncidp As Integer) As Integer
        End Function

        ' int nc_create(const char *path, int cmode, int *ncidp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_create(path As String, cmode As Integer, ByRef ncidp As Integer) As Integer
        End Function

        ' int nc_close(int ncid);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_close(ncid As Integer) As Integer
        End Function

        ' int nc_enddef(int ncid);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_enddef(ncid As Integer) As Integer
        End Function

        ' int nc_inq(int ncid, int *ndimsp, int *nvarsp, int *nattsp, int *unlimdimidp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_inq(ncid As Integer, ByRef ndimsp As Integer, ByRef nvarsp As Integer,
                                      ByRef nattsp As Integer, ByRef unlimdimidp As Integer) As Integer
        End Function

        ' int nc_inq_var(int ncid, int varid, char *name, nc_type *xtypep, int *ndimsp,
        '                int *dimidsp, int *nattsp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_inq_var(ncid As Integer, varid As Integer, <Out> name As Byte(),
                                          ByRef xtypep As nc_type, ByRef ndimsp As Integer,
                                          <Out> dimidsp As Integer(), ByRef nattsp As Integer) As Integer
        End Function

        ' int nc_inq_dim(int ncid, int dimid, char *name, size_t *lenp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_inq_dim(ncid As Integer, dimid As Integer, <Out> name As Byte(),
                                          ByRef lenp As IntPtr) As Integer
        End Function

        ' int nc_inq_dimlen(int ncid, int dimid, size_t *lenp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_inq_dimlen(ncid As Integer, dimid As Integer, ByRef lenp As IntPtr) As Integer
        End Function

        ' int nc_inq_varid(int ncid, const char *name, int *varidp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_inq_varid(ncid As Integer, name As String, ByRef varidp As Integer) As Integer
        End Function

        ' int nc_inq_dimid(int ncid, const char *name, int *idp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_inq_dimid(ncid As Integer, name As String, ByRef idp As Integer) As Integer
        End Function

        ' int nc_inq_attname(int ncid, int varid, int attnum, char *name);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_inq_attname(ncid As Integer, varid As Integer, attnum As Integer,
                                              <Out> name As Byte()) As Integer
        End Function

        ' int nc_inq_att(int ncid, int varid, const char *name, nc_type *xtypep, size_t *lenp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_inq_att(ncid As Integer, varid As Integer, name As String,
                                          ByRef xtypep As nc_type, ByRef lenp As IntPtr) As Integer
        End Function

        ' int nc_inq_varndims(int ncid, int varid, int *ndimsp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_inq_varndims(ncid As Integer, varid As Integer, ByRef ndimsp As Integer) As Integer
        End Function

        ' int nc_inq_vardimid(int ncid, int varid, int *dimidsp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_inq_vardimid(ncid As Integer, varid As Integer, <Out> dimidsp As Integer()) As Integer
        End Function

        ' int nc_def_dim(int ncid, const char *name, size_t len, int *idp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_def_dim(ncid As Integer, name As String, len As IntPtr, ByRef idp As Integer) As Integer
        End Function

        ' int nc_def_var(int ncid, const char *name, nc_type xtype, int ndims,
        '                const int *dimidsp, int *varidp);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_def_var(ncid As Integer, name As String, xtype As nc_type, ndims As Integer,
                                          <[In]> dimidsp As Integer(), ByRef varidp As Integer) As Integer
        End Function

        ' int nc_get_att_uchar(int ncid, int varid, const char *name, unsigned char *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_get_att_uchar(ncid As Integer, varid As Integer, name As String, <Out> ip As Byte()) As Integer
        End Function

        ' int nc_get_att_text(int ncid, int varid, const char *name, char *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_get_att_text(ncid As Integer, varid As Integer, name As String, <Out> ip As Byte()) As Integer
        End Function

        ' int nc_get_att_short(int ncid, int varid, const char *name, short *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_get_att_short(ncid As Integer, varid As Integer, name As String, <Out> ip As Short()) As Integer
        End Function

        ' int nc_get_att_int(int ncid, int varid, const char *name, int *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_get_att_int(ncid As Integer, varid As Integer, name As String, <Out> ip As Integer()) As Integer
        End Function

        ' int nc_get_att_float(int ncid, int varid, const char *name, float *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_get_att_float(ncid As Integer, varid As Integer, name As String, <Out> ip As Single()) As Integer
        End Function

        ' int nc_get_att_double(int ncid, int varid, const char *name, double *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_get_att_double(ncid As Integer, varid As Integer, name As String, <Out> ip As Double()) As Integer
        End Function

        ' int nc_put_att_short(int ncid, int varid, const char *name, nc_type xtype, size_t len,
        '                      const short *op);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_put_att_short(ncid As Integer, varid As Integer, name As String, xtype As nc_type,
                                                len As IntPtr, <[In]> op As Short()) As Integer
        End Function

        ' int nc_put_att_float(int ncid, int varid, const char *name, nc_type xtype, size_t len,
        '                      const float *op);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_put_att_float(ncid As Integer, varid As Integer, name As String, xtype As nc_type,
                                                len As IntPtr, <[In]> op As Single()) As Integer
        End Function

        ' int nc_put_att_text(int ncid, int varid, const char *name, size_t len, const char *op);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Friend Shared Function nc_put_att_text(ncid As Integer, varid As Integer, name As String,
                                               len As IntPtr, <[In]> op As Byte()) As Integer
        End Function

        ' int nc_get_vars_short(int ncid, int varid, const size_t *startp, const size_t *countp,
        '                       const ptrdiff_t *stridep, short *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_get_vars_short(ncid As Integer, varid As Integer, <[In]> startp As IntPtr(),
                                                 <[In]> countp As IntPtr(), <[In]> stridep As IntPtr(),
                                                 <Out> ip As Short()) As Integer
        End Function

        ' int nc_get_vars_schar(int ncid, int varid, const size_t *startp, const size_t *countp,
        '                       const ptrdiff_t *stridep, signed char *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_get_vars_schar(ncid As Integer, varid As Integer, <[In]> startp As IntPtr(),
                                                 <[In]> countp As IntPtr(), <[In]> stridep As IntPtr(),
                                                 <Out> ip As SByte()) As Integer
        End Function

        ' Same entry point; the buffer is the callers' Byte() (same bits as signed char).
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_get_vars_schar(ncid As Integer, varid As Integer, <[In]> startp As IntPtr(),
                                                 <[In]> countp As IntPtr(), <[In]> stridep As IntPtr(),
                                                 <Out> ip As Byte()) As Integer
        End Function

        ' int nc_get_vars_int(int ncid, int varid, const size_t *startp, const size_t *countp,
        '                     const ptrdiff_t *stridep, int *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_get_vars_int(ncid As Integer, varid As Integer, <[In]> startp As IntPtr(),
                                               <[In]> countp As IntPtr(), <[In]> stridep As IntPtr(),
                                               <Out> ip As Integer()) As Integer
        End Function

        ' int nc_get_vars_float(int ncid, int varid, const size_t *startp, const size_t *countp,
        '                       const ptrdiff_t *stridep, float *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_get_vars_float(ncid As Integer, varid As Integer, <[In]> startp As IntPtr(),
                                                 <[In]> countp As IntPtr(), <[In]> stridep As IntPtr(),
                                                 <Out> ip As Single()) As Integer
        End Function

        ' int nc_get_var_double(int ncid, int varid, double *ip);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_get_var_double(ncid As Integer, varid As Integer, <Out> ip As Double()) As Integer
        End Function

        ' int nc_put_var_float(int ncid, int varid, const float *op);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_put_var_float(ncid As Integer, varid As Integer, <[In]> op As Single()) As Integer
        End Function

        ' int nc_put_var_int(int ncid, int varid, const int *op);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_put_var_int(ncid As Integer, varid As Integer, <[In]> op As Integer()) As Integer
        End Function

        ' int nc_put_vara_short(int ncid, int varid, const size_t *startp, const size_t *countp,
        '                       const short *op);
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_put_vara_short(ncid As Integer, varid As Integer, <[In]> startp As IntPtr(),
                                                 <[In]> countp As IntPtr(), <[In]> op As Short()) As Integer
        End Function

        ' const char *nc_strerror(int ncerr);  -- static string owned by the library: returned as
        ' IntPtr so the marshaller does not try to free it.
        <DllImport(LibName, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
        Friend Shared Function nc_strerror(ncerr As Integer) As IntPtr
        End Function

    End Class

#Region "Files"

    ''' <summary>nc_open: opens an existing file. mode NC_NOWRITE (0) for read-only.</summary>
    Public Shared Function nc_open(path As String, mode As Integer, ByRef ncidp As Integer) As Integer
        Return Native.nc_open(path, mode, ncidp)
    End Function

    ''' <summary>nc_create: creates a file and leaves it in define mode.</summary>
    Public Shared Function nc_create(path As String, cmode As Integer, ByRef ncidp As Integer) As Integer
        Return Native.nc_create(path, cmode, ncidp)
    End Function

    ''' <summary>nc_close</summary>
    Public Shared Function nc_close(ncid As Integer) As Integer
        Return Native.nc_close(ncid)
    End Function

    ''' <summary>nc_enddef: leaves define mode.</summary>
    Public Shared Function nc_enddef(ncid As Integer) As Integer
        Return Native.nc_enddef(ncid)
    End Function

    ''' <summary>nc_strerror: the library's message for a status code.</summary>
    Public Shared Function nc_strerror(ncerr As Integer) As String
        Return Marshal.PtrToStringAnsi(Native.nc_strerror(ncerr))
    End Function

#End Region

#Region "Inquiry"

    ''' <summary>nc_inq</summary>
    Public Shared Function nc_inq(ncid As Integer, ByRef ndimsp As Integer, ByRef nvarsp As Integer,
                                  ByRef nattsp As Integer, ByRef unlimdimidp As Integer) As Integer
        Return Native.nc_inq(ncid, ndimsp, nvarsp, nattsp, unlimdimidp)
    End Function

    ''' <summary>
    ''' nc_inq_var. The name replaces the content of <paramref name="name"/> (which may be
    ''' Nothing). Dimension ids are copied into <paramref name="dimidsp"/> up to its length:
    ''' the library writes ndims ids, and an array shorter than that would be overrun.
    ''' </summary>
    Public Shared Function nc_inq_var(ncid As Integer, varid As Integer, name As StringBuilder,
                                      ByRef xtypep As nc_type, ByRef ndimsp As Integer, dimidsp As Integer(),
                                      ByRef nattsp As Integer) As Integer
        Dim nameBuf As Byte() = If(name Is Nothing, Nothing, New Byte(NameBufferBytes - 1) {})
        Dim status As Integer = Native.nc_inq_var(ncid, varid, nameBuf, xtypep, ndimsp, Nothing, nattsp)
        If status <> NC_NOERR Then Return status
        SetName(name, nameBuf)
        If dimidsp IsNot Nothing AndAlso ndimsp > 0 Then
            Dim ids(ndimsp - 1) As Integer
            status = Native.nc_inq_vardimid(ncid, varid, ids)
            If status <> NC_NOERR Then Return status
            Array.Copy(ids, dimidsp, Math.Min(ids.Length, dimidsp.Length))
        End If
        Return status
    End Function

    ''' <summary>nc_inq_dim: name (up to NC_MAX_NAME) and length of a dimension.</summary>
    Public Shared Function nc_inq_dim(ncid As Integer, dimid As Integer, name As StringBuilder,
                                      ByRef lenp As Integer) As Integer
        Dim nameBuf As Byte() = If(name Is Nothing, Nothing, New Byte(NameBufferBytes - 1) {})
        Dim len As IntPtr
        Dim status As Integer = Native.nc_inq_dim(ncid, dimid, nameBuf, len)
        If status <> NC_NOERR Then Return status
        SetName(name, nameBuf)
        lenp = SizeToInteger(len)
        Return status
    End Function

    ''' <summary>nc_inq_dimlen</summary>
    Public Shared Function nc_inq_dimlen(ncid As Integer, dimid As Integer, ByRef lenp As Integer) As Integer
        Dim len As IntPtr
        Dim status As Integer = Native.nc_inq_dimlen(ncid, dimid, len)
        If status = NC_NOERR Then lenp = SizeToInteger(len)
        Return status
    End Function

    ''' <summary>nc_inq_varid</summary>
    Public Shared Function nc_inq_varid(ncid As Integer, name As String, ByRef varidp As Integer) As Integer
        Return Native.nc_inq_varid(ncid, name, varidp)
    End Function

    ''' <summary>nc_inq_dimid</summary>
    Public Shared Function nc_inq_dimid(ncid As Integer, name As String, ByRef idp As Integer) As Integer
        Return Native.nc_inq_dimid(ncid, name, idp)
    End Function

    ''' <summary>nc_inq_attname: the name replaces the content of <paramref name="name"/>.</summary>
    Public Shared Function nc_inq_attname(ncid As Integer, varid As Integer, attnum As Integer,
                                          name As StringBuilder) As Integer
        Dim nameBuf As Byte() = If(name Is Nothing, Nothing, New Byte(NameBufferBytes - 1) {})
        Dim status As Integer = Native.nc_inq_attname(ncid, varid, attnum, nameBuf)
        If status = NC_NOERR Then SetName(name, nameBuf)
        Return status
    End Function

    ''' <summary>nc_inq_att: type and number of values of an attribute.</summary>
    Public Shared Function nc_inq_att(ncid As Integer, varid As Integer, name As String,
                                      ByRef xtypep As nc_type, ByRef lenp As Integer) As Integer
        Dim len As IntPtr
        Dim status As Integer = Native.nc_inq_att(ncid, varid, name, xtypep, len)
        If status = NC_NOERR Then lenp = SizeToInteger(len)
        Return status
    End Function

    ''' <summary>nc_inq_varndims</summary>
    Public Shared Function nc_inq_varndims(ncid As Integer, varid As Integer, ByRef ndimsp As Integer) As Integer
        Return Native.nc_inq_varndims(ncid, varid, ndimsp)
    End Function

    ''' <summary>
    ''' nc_inq_vardimid. The ids are copied into <paramref name="dimidsp"/> up to its length.
    ''' </summary>
    Public Shared Function nc_inq_vardimid(ncid As Integer, varid As Integer, dimidsp As Integer()) As Integer
        Dim ndims As Integer
        Return nc_inq_vardimid(ncid, varid, dimidsp, ndims)
    End Function

    ''' <summary>
    ''' nc_inq_vardimid with the form the callers use: the C call has no fourth argument; here
    ''' <paramref name="ndimsp"/> receives the number of dimension ids of the variable.
    ''' </summary>
    Public Shared Function nc_inq_vardimid(ncid As Integer, varid As Integer, dimidsp As Integer(),
                                           ByRef ndimsp As Integer) As Integer
        Dim ndims As Integer
        Dim status As Integer = Native.nc_inq_varndims(ncid, varid, ndims)
        If status <> NC_NOERR Then Return status
        Dim ids(Math.Max(ndims, 1) - 1) As Integer
        status = Native.nc_inq_vardimid(ncid, varid, ids)
        If status <> NC_NOERR Then Return status
        If dimidsp IsNot Nothing Then Array.Copy(ids, dimidsp, Math.Min(ndims, dimidsp.Length))
        ndimsp = ndims
        Return status
    End Function

#End Region

#Region "Definitions"

    ''' <summary>nc_def_dim: len is a size_t in C (0 = NC_UNLIMITED).</summary>
    Public Shared Function nc_def_dim(ncid As Integer, name As String, len As Long, ByRef idp As Integer) As Integer
        Return Native.nc_def_dim(ncid, name, New IntPtr(len), idp)
    End Function

    ''' <summary>nc_def_var</summary>
    Public Shared Function nc_def_var(ncid As Integer, name As String, xtype As nc_type, ndims As Integer,
                                      dimidsp As Integer(), ByRef varidp As Integer) As Integer
        Return Native.nc_def_var(ncid, name, xtype, ndims, dimidsp, varidp)
    End Function

#End Region

#Region "Attributes"

    ''' <summary>nc_get_att_uchar</summary>
    Public Shared Function nc_get_att_uchar(ncid As Integer, varid As Integer, name As String, ip As Byte()) As Integer
        Return Native.nc_get_att_uchar(ncid, varid, name, ip)
    End Function

    ''' <summary>
    ''' nc_get_att_text: the text (up to the first NUL, decoded as UTF-8) replaces the content of
    ''' <paramref name="ip"/>. The buffer is sized here from nc_inq_att, not from ip's capacity.
    ''' </summary>
    Public Shared Function nc_get_att_text(ncid As Integer, varid As Integer, name As String, ip As StringBuilder) As Integer
        Dim text As String = Nothing
        Dim status As Integer = GetAttText(ncid, varid, name, text)
        If status = NC_NOERR AndAlso ip IsNot Nothing Then
            ip.Length = 0
            ip.Append(text)
        End If
        Return status
    End Function

    ''' <summary>nc_get_att_text into a String (same rules as the StringBuilder form).</summary>
    Public Shared Function nc_get_att_text(ncid As Integer, varid As Integer, name As String, ByRef ip As String) As Integer
        Dim text As String = Nothing
        Dim status As Integer = GetAttText(ncid, varid, name, text)
        If status = NC_NOERR Then ip = text
        Return status
    End Function

    ''' <summary>nc_get_att_short</summary>
    Public Shared Function nc_get_att_short(ncid As Integer, varid As Integer, name As String, ip As Short()) As Integer
        Return Native.nc_get_att_short(ncid, varid, name, ip)
    End Function

    ''' <summary>nc_get_att_int</summary>
    Public Shared Function nc_get_att_int(ncid As Integer, varid As Integer, name As String, ip As Integer()) As Integer
        Return Native.nc_get_att_int(ncid, varid, name, ip)
    End Function

    ''' <summary>nc_get_att_float</summary>
    Public Shared Function nc_get_att_float(ncid As Integer, varid As Integer, name As String, ip As Single()) As Integer
        Return Native.nc_get_att_float(ncid, varid, name, ip)
    End Function

    ''' <summary>nc_get_att_double</summary>
    Public Shared Function nc_get_att_double(ncid As Integer, varid As Integer, name As String, ip As Double()) As Integer
        Return Native.nc_get_att_double(ncid, varid, name, ip)
    End Function

    ''' <summary>nc_put_att_short: writes the first len values of op.</summary>
    Public Shared Function nc_put_att_short(ncid As Integer, varid As Integer, name As String, xtype As nc_type,
                                            len As Long, op As Short()) As Integer
        Return Native.nc_put_att_short(ncid, varid, name, xtype, New IntPtr(len), op)
    End Function

    ''' <summary>nc_put_att_float: writes the first len values of op.</summary>
    Public Shared Function nc_put_att_float(ncid As Integer, varid As Integer, name As String, xtype As nc_type,
                                            len As Long, op As Single()) As Integer
        Return Native.nc_put_att_float(ncid, varid, name, xtype, New IntPtr(len), op)
    End Function

    ''' <summary>
    ''' nc_put_att_text: writes the first len characters of op (all of it when len is the
    ''' string's length), encoded as UTF-8; the byte count is what the library receives.
    ''' </summary>
    Public Shared Function nc_put_att_text(ncid As Integer, varid As Integer, name As String,
                                           len As Long, op As String) As Integer
        Dim s As String = If(op, String.Empty)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(s.Substring(0, CInt(Math.Min(len, CLng(s.Length)))))
        Return Native.nc_put_att_text(ncid, varid, name, New IntPtr(bytes.Length), bytes)
    End Function

#End Region

#Region "Data"

    ''' <summary>nc_get_vars_short: start, count and stride (Nothing = all 1) per dimension.</summary>
    Public Shared Function nc_get_vars_short(ncid As Integer, varid As Integer, startp As Integer(), countp As Integer(),
                                             stridep As Integer(), ip As Short()) As Integer
        Dim start As IntPtr() = Nothing, count As IntPtr() = Nothing, stride As IntPtr() = Nothing
        Dim status As Integer = PrepareSlab(ncid, varid, startp, countp, stridep, start, count, stride)
        If status <> NC_NOERR Then Return status
        Return Native.nc_get_vars_short(ncid, varid, start, count, stride, ip)
    End Function

    ''' <summary>nc_get_vars_schar into an SByte() buffer.</summary>
    Public Shared Function nc_get_vars_schar(ncid As Integer, varid As Integer, startp As Integer(), countp As Integer(),
                                             stridep As Integer(), ip As SByte()) As Integer
        Dim start As IntPtr() = Nothing, count As IntPtr() = Nothing, stride As IntPtr() = Nothing
        Dim status As Integer = PrepareSlab(ncid, varid, startp, countp, stridep, start, count, stride)
        If status <> NC_NOERR Then Return status
        Return Native.nc_get_vars_schar(ncid, varid, start, count, stride, ip)
    End Function

    ''' <summary>nc_get_vars_schar into a Byte() buffer (the bytes are the signed chars as stored).</summary>
    Public Shared Function nc_get_vars_schar(ncid As Integer, varid As Integer, startp As Integer(), countp As Integer(),
                                             stridep As Integer(), ip As Byte()) As Integer
        Dim start As IntPtr() = Nothing, count As IntPtr() = Nothing, stride As IntPtr() = Nothing
        Dim status As Integer = PrepareSlab(ncid, varid, startp, countp, stridep, start, count, stride)
        If status <> NC_NOERR Then Return status
        Return Native.nc_get_vars_schar(ncid, varid, start, count, stride, ip)
    End Function

    ''' <summary>nc_get_vars_int</summary>
    Public Shared Function nc_get_vars_int(ncid As Integer, varid As Integer, startp As Integer(), countp As Integer(),
                                           stridep As Integer(), ip As Integer()) As Integer
        Dim start As IntPtr() = Nothing, count As IntPtr() = Nothing, stride As IntPtr() = Nothing
        Dim status As Integer = PrepareSlab(ncid, varid, startp, countp, stridep, start, count, stride)
        If status <> NC_NOERR Then Return status
        Return Native.nc_get_vars_int(ncid, varid, start, count, stride, ip)
    End Function

    ''' <summary>nc_get_vars_float</summary>
    Public Shared Function nc_get_vars_float(ncid As Integer, varid As Integer, startp As Integer(), countp As Integer(),
                                             stridep As Integer(), ip As Single()) As Integer
        Dim start As IntPtr() = Nothing, count As IntPtr() = Nothing, stride As IntPtr() = Nothing
        Dim status As Integer = PrepareSlab(ncid, varid, startp, countp, stridep, start, count, stride)
        If status <> NC_NOERR Then Return status
        Return Native.nc_get_vars_float(ncid, varid, start, count, stride, ip)
    End Function

    ''' <summary>nc_get_var_double</summary>
    Public Shared Function nc_get_var_double(ncid As Integer, varid As Integer, ip As Double()) As Integer
        Return Native.nc_get_var_double(ncid, varid, ip)
    End Function

    ''' <summary>nc_put_var_float</summary>
    Public Shared Function nc_put_var_float(ncid As Integer, varid As Integer, op As Single()) As Integer
        Return Native.nc_put_var_float(ncid, varid, op)
    End Function

    ''' <summary>nc_put_var_int</summary>
    Public Shared Function nc_put_var_int(ncid As Integer, varid As Integer, op As Integer()) As Integer
        Return Native.nc_put_var_int(ncid, varid, op)
    End Function

    ''' <summary>nc_put_vara_short: start and count per dimension; op holds the product of count.</summary>
    Public Shared Function nc_put_vara_short(ncid As Integer, varid As Integer, startp As Integer(), countp As Integer(),
                                             op As Short()) As Integer
        Dim start As IntPtr() = Nothing, count As IntPtr() = Nothing, stride As IntPtr() = Nothing
        Dim status As Integer = PrepareSlab(ncid, varid, startp, countp, Nothing, start, count, stride)
        If status <> NC_NOERR Then Return status
        Return Native.nc_put_vara_short(ncid, varid, start, count, op)
    End Function

#End Region

#Region "Helpers"

    ' Replaces the builder's content with the NUL-terminated UTF-8 name in buf.
    Private Shared Sub SetName(name As StringBuilder, buf As Byte())
        If name Is Nothing OrElse buf Is Nothing Then Return
        name.Length = 0
        name.Append(DecodeText(buf, buf.Length))
    End Sub

    ' UTF-8 text of the first n bytes of buf, cut at the first NUL.
    Private Shared Function DecodeText(buf As Byte(), n As Integer) As String
        Dim stopAt As Integer = Array.IndexOf(buf, CByte(0), 0, n)
        If stopAt < 0 Then stopAt = n
        Return Encoding.UTF8.GetString(buf, 0, stopAt)
    End Function

    ' size_t result to the Integer the callers hold; throws OverflowException above Integer.MaxValue.
    Private Shared Function SizeToInteger(value As IntPtr) As Integer
        Return CInt(value.ToInt64())
    End Function

    Private Shared Function GetAttText(ncid As Integer, varid As Integer, name As String, ByRef text As String) As Integer
        Dim xtype As nc_type
        Dim len As IntPtr
        Dim status As Integer = Native.nc_inq_att(ncid, varid, name, xtype, len)
        If status <> NC_NOERR Then Return status
        Dim n As Integer = SizeToInteger(len)
        Dim buf(n) As Byte            ' n bytes of text plus a zero byte
        status = Native.nc_get_att_text(ncid, varid, name, buf)
        If status = NC_NOERR Then text = DecodeText(buf, n)
        Return status
    End Function

    ' Widens the callers' Integer start/count/stride arrays to the size_t/ptrdiff_t arrays of
    ' the C call, one value per dimension of the variable. A Nothing stride stays Nothing (NULL,
    ' meaning stride 1).
    Private Shared Function PrepareSlab(ncid As Integer, varid As Integer, startp As Integer(), countp As Integer(),
                                        stridep As Integer(),
                                        ByRef start As IntPtr(), ByRef count As IntPtr(), ByRef stride As IntPtr()) As Integer
        Dim ndims As Integer
        Dim status As Integer = Native.nc_inq_varndims(ncid, varid, ndims)
        If status <> NC_NOERR Then Return status
        Dim n As Integer = Math.Max(ndims, 1)
        start = New IntPtr(n - 1) {}
        count = New IntPtr(n - 1) {}
        stride = If(stridep Is Nothing, Nothing, New IntPtr(n - 1) {})
        For i As Integer = 0 To ndims - 1
            start(i) = New IntPtr(startp(i))
            count(i) = New IntPtr(countp(i))
            If stride IsNot Nothing Then stride(i) = New IntPtr(stridep(i))
        Next
        Return NC_NOERR
    End Function

#End Region

End Class
