Option Strict Off

''' <summary>
''' An instance keeps one forward and one inverse set-up in its fields. for_init and inv_init both
''' write the same constant fields (r_major, es, e3, ns0, c, rh, lon_center, false_easting,
''' false_northing). So when both sides are set up on one instance, the constants in force are those
''' of whichever ran last, while both flags stay True.
''' </summary>
Public Class Projection
    ' ==== Begin header_2D.h definitions =====================================
    Private utils As New ProgrammingUtilities
    ''' <summary>
    ''' Used by the vector-set overloads that read a file; the image routines create their own MapIO
    ''' or call MapIO members through the type.
    ''' </summary>
    Private amapIO As New MapIO

    ''' <summary>
    ''' These values double as indexes into proj_name, proj_fullname, proj_basename1 and the first
    ''' dimension of proj_param, so 0 to 28 must stay dense and match those arrays' bounds. The same
    ''' numbers are the system codes tested in for_init and for_proj, where 1 is Albers and 21 is
    ''' Sinusoidal.
    ''' </summary>
    Public Enum ProjCode
        GEO = 0
        ALBERS = 1
        AZMEQD = 2
        EQRECT = 3
        EQUIDC = 4
        GOOD = 5
        GNOMON = 6
        GVNSP = 7
        HAMMER = 8
        HOM = 9
        IMOLL = 10
        LAMAZ = 11
        LAMCC = 12
        MERCAT = 13
        MILLER = 14
        MOLL = 15
        OBLEQA = 16
        ORTHO = 17
        PS = 18
        POLYC = 19
        ROBIN = 20
        SNSOID = 21
        SOM = 22
        STEREO = 23
        TM = 24
        UTM = 25
        VGRINT = 26
        WAGIV = 27
        WAGVII = 28
    End Enum

    ''' <summary>
    ''' Numbered like ProjCode for 0 to 28, so a value from GetProjectionTypeNumber can go into
    ''' parameter slot 14 and serve as a system code. The value 31 has no ProjCode, no name entry
    ''' and no proj_param row.
    ''' </summary>
    Public Enum ProjectionType
        Geographic = 0
        Albers_Conical_Equal_Area = 1
        Azimuthal_Equidistant = 2
        Equirectangular = 3
        Equidistant_Conic = 4
        Interrupted_Goode_Homolosine = 5
        Gnomonic = 6
        General_Vertical_Near_Side_Perspective = 7
        Hammer = 8
        Hotine_Oblique_Mercator__HOM = 9
        Interrupted_Mollweide = 10
        Lambert_Azimuthal_Equal_Area = 11
        Lambert_Conformal_Conic = 12
        Mercator = 13
        Miller_Cylindrical = 14
        Mollweide = 15
        Oblated_Equal_Area = 16
        Orthographic = 17
        Polar_Stereographic = 18
        Polyconic = 19
        Robinson = 20
        Sinusoidal = 21
        Space_Oblique_Mercator__SOM = 22
        Stereographic = 23
        Transverse_Mercator = 24
        Universal_Transverse_Mercator = 25
        Van_der_Grinten = 26
        Wagner_IV = 27
        Wagner_VII = 28
        Modified_Stereographic_Conformal__Alaska = 31
    End Enum

    Public Structure xypoint_long
        Dim x As Int32
        Dim y As Int32
    End Structure

    Public Structure xypoint_double
        Dim x As Double
        Dim y As Double
    End Structure

    ''' <summary>
    ''' Holds one comma-separated WKT token after ExtractProjStringSets splits it at '['. strings(0)
    ''' is the keyword or bare number, and strings(1), when present, is the quoted name that
    ''' followed the bracket.
    ''' </summary>
    Public Structure stringset
        Dim strings() As String
    End Structure

    Private proj_name(28) As String
    Private proj_fullname(28) As String
    ''' <summary>
    ''' proj_basename1 holds the lowercase fragments that GetProjParamsFromFile looks for inside a
    ''' .prj projection name; all three tables are indexed by ProjCode.
    ''' </summary>
    Private proj_basename1(28) As String
    ''' <summary>
    ''' The row is a ProjCode. Column k holds the WKT parameter name whose value
    ''' GetProjParamsFromFile stores in slot k-1 of the parameter array; for example, column 3
    ''' 'Standard_Parallel_1' goes to slot 2 and column 7 'False_Easting' goes to slot 6. Only
    ''' columns 3 to 8 are filled, and row 0 stays empty.
    ''' </summary>
    Public proj_param(28, 12) As String

    '========================== ellipsoid and spheroid ==============================
    'double r_major; /* major axis    */
    'double r_minor; /* minor axis    */
    '=================================================================================
    Private major(20) As Double
    ''' <summary>
    ''' major, minor and spheroid_name are parallel tables indexed by spheroid code 0 to 20, and
    ''' define_proj_params and sphdz read an entry by that code. Codes 19 and 20 have equal axes, so
    ''' they describe spheres.
    ''' </summary>
    Private minor(20) As Double
    Private spheroid_name(20) As String
    ' ==== End header_2D.h definitions ======================================

    ' ==== Begin proj_2D.h definitions =======================================

    Public outparm(16) As Double '   projection parameters 
    ''' <summary>
    ''' outparm and inparm have 17 slots (0 to 16): 0 and 1 for the ellipsoid, 2 to 12 for the
    ''' projection values copied by define_proj_params. GetProjParamsFromFile replaces outparm with
    ''' a 16-slot array when outparm is passed to it.
    ''' </summary>
    Public inparm(16) As Double ' projection parameters 

    Public for_trans As String '            forward transformation function 
    ''' <summary>
    ''' Set True by for_init and read through For_initialized. While it is True, the
    ''' reproject_point_forward overloads skip set-up and reuse the constants already derived,
    ''' whatever parameters they are given.
    ''' </summary>
    Dim forinit As Boolean '           forward initialized flag 
    ''' <summary>
    ''' Set True by inv_init. While it is True, the reproject_point_inverse overloads ignore their
    ''' parameters and reuse the existing inverse constants.
    ''' </summary>
    Dim invinit As Boolean '           inverse initialized flag 

    ' ==== Begin global definitions ==========================================

    Public r_major As Double     ' major axis 
    ''' <summary>
    ''' r_major and r_minor are written by sphdz through for_init or inv_init, and written again by
    ''' the Albers init routines from the same values.
    ''' </summary>
    Public r_minor As Double     ' minor axis 
    ''' <summary>
    ''' Albers constant ms1^2 + ns0*qs1, shared by alberfor and alberinv.
    ''' </summary>
    Public c As Double           ' constant of projection 
    ''' <summary>
    ''' Eccentricity, sqrt(es). It is unrelated to the series coefficient that phi3z and mlfn take
    ''' as a parameter of the same name, which hides this field inside those functions.
    ''' </summary>
    Public e3 As Double          ' eccentricity 
    Public es As Double          ' (eccentricity)^2 
    ''' <summary>
    ''' In the Albers routines rh is set to r_major*sqrt(c - ns0*qs0)/ns0, the projected radius of
    ''' the latitude of origin. That value makes the origin come out at y = false_northing.
    ''' </summary>
    Public rh As Double          ' R * cos(lat0) 
    ''' <summary>
    ''' Set to (ms1^2 - ms2^2)/(qs2 - qs1), or to sin(lat1) when both standard parallels coincide.
    ''' Its sign decides the sign of rh1 in alberinv.
    ''' </summary>
    Public ns0 As Double         ' constant of the cone 
    ''' <summary>
    ''' Held in radians after the D2R conversion in for_init or inv_init.
    ''' </summary>
    Public lon_center As Double  ' center longitude 
    ''' <summary>
    ''' Taken from parameter slots 6 and 7, in meters. The forward routines add them after
    ''' projecting, and the inverse routines subtract them before inverting.
    ''' </summary>
    Public false_easting As Double         ' x offset in meters 
    Public false_northing As Double         ' y offset in meters 

    ' ==== End global definitions ============================================

    Const PI As Double = 3.14159265358979
    Const HALF_PI As Double = PI / 2
    Const TWO_PI As Double = PI * 2
    ''' <summary>
    ''' Tolerance for angle comparisons in radians, for the stopping tests in phi2z, phi3z and
    ''' phi4z, and the eccentricity below which phi1z treats the ellipsoid as a sphere.
    ''' </summary>
    Const EPSLN As Double = 0.0000000001
    Const R2D As Double = 57.2957795131
    ''' <summary>
    ''' for_proj and for_init multiply by this, and inv_proj divides by it, so every public point
    ''' routine takes and returns degrees while the equations work in radians.
    ''' </summary>
    Const D2R As Double = (PI / 180)
    Const S2R As Double = D2R / 3600 '/* Seconds to radians */

    Const OK As Integer = 0 '      /* OK return value */
    Const AN_ERROR As Integer = -1 '     /* error return value */
    Const IN_BREAK As Integer = -2 ' /* return value on "break" input */
    Const MAX_VAL As Integer = 4 '    /* max. length of an ASCII number */

    ''' <summary>
    ''' MAXLONG and DBLLONG set the coarse steps adjust_lon tries when reducing very large
    ''' longitudes.
    ''' </summary>
    Const MAXLONG As Double = 2147483647
    Const DBLLONG As Double = 4.61168601 * 10 ^ 18

    ' ==== End proj_2D.h definitions =========================================

    ' ==== Begin misc.h definitions ==========================================

    Const COEFCT As Integer = 15 ' /* number of projection coefficients */
    ''' <summary>
    ''' alberforint returns this value as its error code for symmetric standard parallels.
    ''' </summary>
    Const PROJCT As Integer = 31 ' /* number of projection */
    ''' <summary>
    ''' Highest valid spheroid code; sphdz replaces larger codes with 0.
    ''' </summary>
    Const DATMCT As Integer = 20 '/* number of reference spheroids */

    Const MAXPROJ As Integer = 30 '	/* maximum UTM projection code number */
    Const MAXUNIT As Integer = 5 '/* number of measurement units */

    ''' <summary>
    ''' init compares its ipr and jpr arguments with these: 0 sends reports to the console, 1 to a
    ''' file, 2 to both, and any other value turns reporting off.
    ''' </summary>
    Const GEO_TERM As Integer = 0 '	/* flag for terminal output */
    Const GEO_FILE As Integer = 1 '	/* flag for file output */

    Const GEO_TRUE As Integer = 1 ' /* logical "TRUE" value */
    Const GEO_FALSE As Integer = -1 '/* logical "FALSE" value */

    ' ==== End misc.h definitions ============================================

    ' ==== Begin report_2D.c definitions =====================================

    Private terminal_p, terminal_e, file_p, file_e As Boolean '/* flags for error and param output */

    ''' <summary>
    ''' These are the files that p_error and the report subs append to. Each write opens and closes
    ''' its file, so nothing stays open between calls.
    ''' </summary>
    Dim parm_file, err_file As String

    ''' <summary>
    ''' Unit numbers from FreeFile; each is nonzero only while a write is in progress.
    ''' </summary>
    Dim fptr_p, fptr_e As Integer '/* fortran output units */

    ' ==== End report_2D.c definitions =======================================

    ' ==== Begin cproj2D.c definitions =======================================

    Dim zone As Integer
    ''' <summary>
    ''' Working values for for_init and inv_init, in radians after D2R. radius is overwritten by
    ''' sphdz and, for Sinusoidal, by the Case 21 branch.
    ''' </summary>
    Dim azimuth, alf, angle, lon1, lon2, std_parallel1, std_parallel2, center_long, center_lat, h As Double
    Dim lon_origin, lat_origin, scale_factor, shape_m, shape_n As Double
    Dim start As Integer
    Dim time, radius As Double
    Dim tmpspheroid, path, satnum, mode As Integer

    ' ==== End cproj2D.c definitions =========================================

    Public Property For_initialized() As Boolean
        Get
            Return forinit
        End Get
        Set(ByVal value As Boolean)
            ' Setting False makes the next forward call run define_proj_params and for_init again
            ' with its own arguments; this is the only way to change the forward projection on an
            ' existing instance.
            forinit = value
        End Set
    End Property

    Public Property Inv_initialized() As Boolean
        Get
            Return invinit
        End Get
        Set(ByVal value As Boolean)
            ' Setting False lets the next inverse call rebuild the inverse constants from its
            ' arguments.
            invinit = value
        End Set
    End Property


    ''' <summary>
    ''' Fills the name tables, the per-projection WKT parameter names and the spheroid axes, then
    ''' clears both init flags so that the first point call sets up the projection.
    ''' </summary>
    Public Sub New()
        proj_name(ProjCode.GEO) = "GEO"
        proj_name(ProjCode.ALBERS) = "ALBERS"
        proj_name(ProjCode.AZMEQD) = "AZMEQD"
        proj_name(ProjCode.EQRECT) = "EQRECT"
        proj_name(ProjCode.EQUIDC) = "EQUIDC"
        proj_name(ProjCode.GOOD) = "GOOD"
        proj_name(ProjCode.GNOMON) = "GNOMON"
        proj_name(ProjCode.GVNSP) = "GVNSP"
        proj_name(ProjCode.HAMMER) = "HAMMER"
        proj_name(ProjCode.HOM) = "HOM"
        proj_name(ProjCode.IMOLL) = "IMOLL"
        proj_name(ProjCode.LAMAZ) = "LAMAZ"
        proj_name(ProjCode.LAMCC) = "LAMCC"
        proj_name(ProjCode.MERCAT) = "MERCAT"
        proj_name(ProjCode.MILLER) = "MILLER"
        proj_name(ProjCode.MOLL) = "MOLL"
        proj_name(ProjCode.OBLEQA) = "OBLEQA"
        proj_name(ProjCode.ORTHO) = "ORTHO"
        proj_name(ProjCode.PS) = "PS"
        proj_name(ProjCode.POLYC) = "POLYC"
        proj_name(ProjCode.ROBIN) = "ROBIN"
        proj_name(ProjCode.SNSOID) = "SNSOID"
        proj_name(ProjCode.SOM) = "SOM"
        proj_name(ProjCode.STEREO) = "STEREO"
        proj_name(ProjCode.TM) = "TM"
        proj_name(ProjCode.UTM) = "UTM"
        proj_name(ProjCode.VGRINT) = "VGRINT"
        proj_name(ProjCode.WAGIV) = "WAGIV"
        proj_name(ProjCode.WAGVII) = "WAGVII"

        proj_fullname(ProjCode.GEO) = "Geographic"
        proj_fullname(ProjCode.ALBERS) = "Albers Conical Equal Area"
        proj_fullname(ProjCode.AZMEQD) = "Azimuthal Equidistant"
        proj_fullname(ProjCode.EQRECT) = "Equirectangular"
        proj_fullname(ProjCode.EQUIDC) = "Equidistant Conic"
        proj_fullname(ProjCode.GOOD) = "Interrupted Goode Homolosine"
        proj_fullname(ProjCode.GNOMON) = "Gnomonic"
        proj_fullname(ProjCode.GVNSP) = "General Vertical Near-Side Perspective"
        proj_fullname(ProjCode.HAMMER) = "Hammer"
        proj_fullname(ProjCode.HOM) = "Hotine Oblique Mercator--HOM"
        proj_fullname(ProjCode.IMOLL) = "Interrupted Mollweide"
        proj_fullname(ProjCode.LAMAZ) = "Lambert Azimuthal Equal Area"
        proj_fullname(ProjCode.LAMCC) = "Lambert Conformal Conic"
        proj_fullname(ProjCode.MERCAT) = "Mercator"
        proj_fullname(ProjCode.MILLER) = "Miller Cylindrical"
        proj_fullname(ProjCode.MOLL) = "Mollweide"
        proj_fullname(ProjCode.OBLEQA) = "Oblated Equal Area"
        proj_fullname(ProjCode.ORTHO) = "Orthographic"
        proj_fullname(ProjCode.PS) = "Polar Stereographic"
        proj_fullname(ProjCode.POLYC) = "Polyconic"
        proj_fullname(ProjCode.ROBIN) = "Robinson"
        proj_fullname(ProjCode.SNSOID) = "Sinusoidal"
        proj_fullname(ProjCode.SOM) = "Space Oblique Mercator--SOM"
        proj_fullname(ProjCode.STEREO) = "Stereographic"
        proj_fullname(ProjCode.TM) = "Transverse Mercator"
        proj_fullname(ProjCode.UTM) = "Universal Transverse Mercator"
        proj_fullname(ProjCode.VGRINT) = "Van der Grinten"
        proj_fullname(ProjCode.WAGIV) = "Wagner IV"
        proj_fullname(ProjCode.WAGVII) = "Wagner VII"

        proj_basename1(ProjCode.GEO) = "geographic"
        proj_basename1(ProjCode.ALBERS) = "albers"
        proj_basename1(ProjCode.AZMEQD) = "azimuthal"
        proj_basename1(ProjCode.EQRECT) = "equirectangular"
        proj_basename1(ProjCode.EQUIDC) = "equidistant"
        proj_basename1(ProjCode.GOOD) = "goode"
        proj_basename1(ProjCode.GNOMON) = "gnomonic"
        proj_basename1(ProjCode.GVNSP) = "perspective"
        proj_basename1(ProjCode.HAMMER) = "hammer"
        proj_basename1(ProjCode.HOM) = "hotine"
        proj_basename1(ProjCode.IMOLL) = "interrupted_mollweide"
        proj_basename1(ProjCode.LAMAZ) = "lambert_azimuthal"
        proj_basename1(ProjCode.LAMCC) = "lambert_conformal"
        proj_basename1(ProjCode.MERCAT) = "mercator"
        proj_basename1(ProjCode.MILLER) = "miller"
        proj_basename1(ProjCode.MOLL) = "mollweide"
        proj_basename1(ProjCode.OBLEQA) = "oblated"
        proj_basename1(ProjCode.ORTHO) = "orthographic"
        proj_basename1(ProjCode.PS) = "polar"
        proj_basename1(ProjCode.POLYC) = "polyconic"
        proj_basename1(ProjCode.ROBIN) = "robinson"
        proj_basename1(ProjCode.SNSOID) = "sinusoidal"
        proj_basename1(ProjCode.SOM) = "oblique_mercator"
        proj_basename1(ProjCode.STEREO) = "stereographic"
        proj_basename1(ProjCode.TM) = "transverse_mercator"
        proj_basename1(ProjCode.UTM) = "universal_transverse_mercator"
        proj_basename1(ProjCode.VGRINT) = "van_der_grinten"
        proj_basename1(ProjCode.WAGIV) = "wagner_IV"
        proj_basename1(ProjCode.WAGVII) = "wagner_VII"

        ' Starts at 1, so the GEO row keeps no parameter names and GetProjParamsFromFile takes
        ' nothing from a geographic .prj. Every other row gets false easting and northing in
        ' columns 7 and 8.
        For projnum As Int32 = 1 To 28
            proj_param(projnum, 7) = "False_Easting"
            proj_param(projnum, 8) = "False_Northing"

            ' Column 3 feeds slot 2 and column 4 feeds slot 3. The conics get their two standard
            ' parallels there, and HOM and TM get the scale factor in column 3.
            If projnum = ProjCode.ALBERS Or projnum = ProjCode.EQUIDC Or projnum = ProjCode.LAMCC Then
                proj_param(projnum, 3) = "Standard_Parallel_1"
                proj_param(projnum, 4) = "Standard_Parallel_2"
            ElseIf projnum = ProjCode.HOM Or projnum = ProjCode.TM Then
                proj_param(projnum, 3) = "Scale_Factor"
            ElseIf projnum = ProjCode.GVNSP Then
                proj_param(projnum, 3) = "?????Height"
            ElseIf projnum = ProjCode.OBLEQA Then
                proj_param(projnum, 3) = "?????Shapem"
            ElseIf projnum = ProjCode.SOM Then
                proj_param(projnum, 3) = "?????IncAng"
            End If

            ' Column 5 feeds slot 4, the longitude the projection is centred on. WKT calls it
            ' central_meridian or longitude_of_center depending on the projection, and either
            ' value lands in the same slot.
            Select Case projnum
                Case ProjCode.ALBERS, ProjCode.EQRECT, ProjCode.EQUIDC, ProjCode.HAMMER, _
                ProjCode.LAMCC, ProjCode.MERCAT, ProjCode.MILLER, ProjCode.MOLL, _
                ProjCode.POLYC, ProjCode.ROBIN, ProjCode.SNSOID, ProjCode.TM, ProjCode.VGRINT, _
                ProjCode.WAGIV, ProjCode.WAGVII
                    proj_param(projnum, 5) = "Central_Meridian"
                Case ProjCode.AZMEQD, ProjCode.GNOMON, ProjCode.GVNSP, ProjCode.LAMAZ, _
                ProjCode.OBLEQA, ProjCode.ORTHO, ProjCode.STEREO
                    proj_param(projnum, 5) = "Longitude_Of_Center"
                Case ProjCode.PS
                    proj_param(projnum, 5) = "?????LongPol"
                Case ProjCode.SOM
                    proj_param(projnum, 5) = "?????AscLong"
            End Select

            ' Column 6 feeds slot 5, the latitude of origin or of center, which Albers uses as
            ' lat_origin.
            Select Case projnum
                Case ProjCode.ALBERS, ProjCode.EQUIDC, ProjCode.HOM, _
                    ProjCode.LAMCC, ProjCode.POLYC, ProjCode.TM, ProjCode.VGRINT
                    proj_param(projnum, 6) = "Latitude_Of_Origin"
                Case ProjCode.AZMEQD, ProjCode.GNOMON, ProjCode.LAMAZ, ProjCode.OBLEQA, _
                ProjCode.ORTHO, ProjCode.STEREO
                    proj_param(projnum, 6) = "Latitude_Of_Center"
                Case ProjCode.EQRECT, ProjCode.MERCAT, ProjCode.PS
                    proj_param(projnum, 6) = "?????TrueScale"
            End Select
        Next

        ' /* Ellipsoid Axis Definitions */
        '	/* --------------------------- */
        '	/*      spheriod            equatorial     polar */
        '	/*   ------------------     ----------    ------- */

        major(0) = 6378206.4
        ' Equatorial radii in meters, indexed by spheroid code; the name for each code is in
        ' spheroid_name at the same index.
        major(1) = 6378249.145
        major(2) = 6377397.155
        major(3) = 6378157.5
        major(4) = 6378388.0
        major(5) = 6378135.0
        major(6) = 6377276.3452
        major(7) = 6378145.0
        major(8) = 6378137.0
        major(9) = 6377563.396
        major(10) = 6377304.063
        major(11) = 6377340.189
        major(12) = 6378137.0 '/* or 6378136.37 */
        major(13) = 6378155.0
        major(14) = 6378160.0
        ' COEFCT is 15, so this fills index 15; DATMCT below is 20. minor and spheroid_name use
        ' the same indexes for those codes.
        major(COEFCT) = 6378245.0
        major(16) = 6378270.0
        major(17) = 6378166.0
        major(18) = 6378150.0
        major(19) = 6370997.0
        major(DATMCT) = 6371007.181 'MODIS earth radius (user selects)

        ' Polar radii in meters. For codes 19 and 20 they equal the equatorial radius, which gives
        ' es = 0 and sends qsfnz and phi1z down their spherical branches.
        minor(0) = 6356583.8
        minor(1) = 6356514.86955
        minor(2) = 6356078.96284
        minor(3) = 6356772.2
        minor(4) = 6356911.94613
        minor(5) = 6356750.519915
        minor(6) = 6356075.4133
        minor(7) = 6356759.769356
        minor(8) = 6356752.31414
        minor(9) = 6356256.91
        minor(10) = 6356103.039
        minor(11) = 6356034.448
        minor(12) = 6356752.314245
        minor(13) = 6356773.3205
        minor(14) = 6356774.719
        minor(COEFCT) = 6356863.0188
        minor(16) = 6356794.343479
        minor(17) = 6356784.283666
        minor(18) = 6356768.337303
        minor(19) = 6370997.0 'm
        minor(DATMCT) = 6371007.181 'm

        spheroid_name(0) = "Clarke 1866 (default)"
        spheroid_name(1) = "Clarke 1880"
        spheroid_name(2) = "Bessel"
        spheroid_name(3) = "International 1967"
        spheroid_name(4) = "International 1909"
        spheroid_name(5) = "WGS 72"
        spheroid_name(6) = "Everest"
        spheroid_name(7) = "WGS 66"
        spheroid_name(8) = "GRS 1980"
        spheroid_name(9) = "Airy"
        spheroid_name(10) = "Modified Everest"
        spheroid_name(11) = "Modified Airy"
        spheroid_name(12) = "WGS 84"
        spheroid_name(13) = "Southeast Asia"
        spheroid_name(14) = "Australian National"
        spheroid_name(COEFCT) = "Krassovsky"
        spheroid_name(16) = "Hough"
        spheroid_name(17) = "Mercury 1960"
        spheroid_name(18) = "Modified Mercury 1968"
        spheroid_name(19) = "Sphere of Radius 6370997 meters"
        spheroid_name(DATMCT) = "Sphere:Radius 6371007.181 (MODIS)"

        For_initialized = False
        Inv_initialized = False
    End Sub

    ''' <summary>
    ''' Projects one longitude/latitude in degrees to map x/y. Only the first call after the flag is
    ''' cleared reads spheroidcode, param, outsys and outzone; later calls pass outsys to for_proj
    ''' but keep the constants from that first set-up.
    ''' </summary>
    Public Sub reproject_point_forward(ByVal lon As Double, ByVal lat As Double, ByRef x As Double, ByRef y As Double, ByVal spheroidcode As Int32, ByVal param() As Double, ByVal outsys As Int32, ByVal outzone As Int32)
        Dim ret As Int32

        If Not For_initialized Then
            define_proj_params(spheroidcode, param)
            ' for_init reads the ellipsoid from outparm slots 0 and 1 only when spheroidcode is
            ' negative; otherwise sphdz takes it from the tables.
            for_init(outsys, outzone, outparm, spheroidcode, "", "", ret)
        End If

        ' For any system code other than 1 or 21, for_proj computes nothing and x and y keep the
        ' values the caller passed.
        for_proj(lon, lat, x, y, outsys)
    End Sub
    ''' <summary>
    ''' Same as the array overload, but takes slots 2 to 12 as separate arguments.
    ''' define_proj_params_old never sets slots 0 and 1 from the caller, so a negative spheroidcode
    ''' leaves whatever outparm held there before.
    ''' </summary>
    Public Sub reproject_point_forward_old(ByVal lon As Double, ByVal lat As Double, ByRef x As Double, ByRef y As Double, ByVal spheroidcode As Int32, ByVal p3 As Double, _
                                    ByVal p4 As Double, ByVal p5 As Double, ByVal p6 As Double,
                                    ByVal p7 As Double, ByVal p8 As Double, ByVal p9 As Double,
                                    ByVal p10 As Double, ByVal p11 As Double, ByVal p12 As Double,
                                    ByVal p13 As Double, ByVal outsys As Int32, ByVal outzone As Int32)
        Dim ret As Int32

        If Not For_initialized Then
            define_proj_params_old(spheroidcode, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13)
            for_init(outsys, outzone, outparm, spheroidcode, "", "", ret)
        End If

        for_proj(lon, lat, x, y, outsys)
    End Sub

    ''' <summary>
    ''' Reads the spheroid code, system code and zone from slots 13, 14 and 15 of parm, the layout
    ''' that GetProjParamsFromFile produces; its slot 13 of -1 makes the .prj ellipsoid in slots 0
    ''' and 1 the one used. parm needs at least 16 entries.
    ''' </summary>
    Public Sub reproject_point_forward(ByVal lon As Double, ByVal lat As Double, ByRef x As Double, ByRef y As Double, ByRef parm() As Double)
        Dim spheroidcode As Int32 = CType(parm(13), Int32)
        Dim outsys As Int32 = CType(parm(14), Int32)
        Dim outzone As Int32 = CType(parm(15), Int32)
        Dim ret As Int32

        If Not For_initialized Then
            define_proj_params(spheroidcode, parm)
            for_init(outsys, outzone, outparm, spheroidcode, "", "", ret)
        End If

        for_proj(lon, lat, x, y, outsys)
    End Sub

    ''' <summary>
    ''' Turns map x/y into longitude/latitude in degrees. It runs define_proj_params and inv_init
    ''' once, then reuses those constants until Inv_initialized is cleared.
    ''' </summary>
    Public Sub reproject_point_inverse(ByVal x As Double, ByVal y As Double, ByRef lon As Double, ByRef lat As Double, ByVal spheroidcode As Int32, ByVal parm() As Double, ByVal insys As Int32, ByVal inzone As Int32)
        Dim ret As Int32

        ' don't want to init the projection for each point or will have problems, need to call form Sub reproject_point
        If Not Inv_initialized Then
            define_proj_params(spheroidcode, parm)
            inv_init(insys, inzone, inparm, spheroidcode, "", "", ret)
        End If

        ' inv_proj takes its outputs first and its inputs second, the reverse of this method's own
        ' order.
        inv_proj(lon, lat, x, y, insys)
    End Sub

    ''' <summary>
    ''' Slot 14 goes into the variable named inzone and slot 15 into insys, and inzone is what
    ''' inv_init and inv_proj receive as the system code. So the system number is read from slot 14,
    ''' exactly as in the forward array overload.
    ''' </summary>
    Public Sub reproject_point_inverse(ByVal x As Double, ByVal y As Double, ByRef lon As Double, ByRef lat As Double, ByRef parm() As Double)
        Dim spheroidcode As Int32 = CType(parm(13), Int32)
        Dim inzone As Int32 = CType(parm(14), Int32)
        Dim insys As Int32 = CType(parm(15), Int32)
        Dim ret As Int32

        ' don't want to init the projection for each point or will have problems, need to call form Sub reproject_point
        If Not Inv_initialized Then
            define_proj_params(spheroidcode, parm)
            inv_init(inzone, insys, inparm, spheroidcode, "", "", ret)
        End If

        inv_proj(lon, lat, x, y, inzone)
    End Sub

    ''' <summary>
    ''' Inverse twin of reproject_point_forward_old. A negative spheroidcode leaves inparm slots 0
    ''' and 1 as they were, since define_proj_params_old writes them only for table codes.
    ''' </summary>
    Public Sub reproject_point_inverse_old(ByVal x As Double, ByVal y As Double, ByRef lon As Double, ByRef lat As Double, ByVal spheroidcode As Int32, ByVal p3 As Double, _
                                           ByVal p4 As Double, ByVal p5 As Double, ByVal p6 As Double, _
                                           ByVal p7 As Double, ByVal p8 As Double, ByVal p9 As Double, _
                                           ByVal p10 As Double, ByVal p11 As Double, ByVal p12 As Double, _
                                           ByVal p13 As Double, ByVal insys As Int32, ByVal inzone As Int32)
        Dim ret As Int32

        ' don't want to init the projection for each point or will have problems, need to call form Sub reproject_point
        If Not Inv_initialized Then
            define_proj_params_old(spheroidcode, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13)
            inv_init(insys, inzone, inparm, spheroidcode, "", "", ret)
        End If

        inv_proj(lon, lat, x, y, insys)
    End Sub

    ''' <summary>
    ''' Unpacks slots 2 to 12 and passes them to define_proj_params_old, so the caller's slots 0 and
    ''' 1 are never copied. As in the other array overload, slot 14 ends up as the system code.
    ''' </summary>
    Public Sub reproject_point_inverse_old(ByVal x As Double, ByVal y As Double, ByRef lon As Double, ByRef lat As Double, ByRef parm() As Double)
        Dim p3 As Double = parm(2)
        Dim p4 As Double = parm(3)
        Dim p5 As Double = parm(4)
        Dim p6 As Double = parm(5)
        Dim p7 As Double = parm(6)
        Dim p8 As Double = parm(7)
        Dim p9 As Double = parm(8)
        Dim p10 As Double = parm(9)
        Dim p11 As Double = parm(10)
        Dim p12 As Double = parm(11)
        Dim p13 As Double = parm(12)

        Dim spheroidcode As Int32 = CType(parm(13), Int32)
        Dim inzone As Int32 = CType(parm(14), Int32)
        Dim insys As Int32 = CType(parm(15), Int32)
        Dim ret As Int32

        ' don't want to init the projection for each point or will have problems, need to call form Sub reproject_point
        If Not Inv_initialized Then
            define_proj_params_old(spheroidcode, p3, p4, p5, p6, p7, p8, p9, p10, p11, p12, p13)
            inv_init(inzone, insys, inparm, spheroidcode, "", "", ret)
        End If

        inv_proj(lon, lat, x, y, inzone)
    End Sub


    ''' <summary>
    ''' Builds a parameter array from the WKT .prj that sits beside ProjParamsFile; the extension is
    ''' swapped to .prj, so either the data file or the .prj itself may be named, as long as the
    ''' named file exists. Slot 0 gets the semi-major axis, slot 1 the inverse flattening, slots 2
    ''' to 7 the projection values through proj_param, slot 13 gets -1 and slot 14 the projection
    ''' type.
    ''' </summary>
    Public Sub GetProjParamsFromFile(ByVal ProjParamsFile As String, ByRef param() As Double)
        Dim tempproj As New Projection
        ' COEFCT = 15, so the result has 16 entries, indices 0 to 15, as reproject_point_forward
        ' and reproject_point_inverse read parm(15). The caller's array is replaced by this one,
        ' not filled in place.
        Dim myparams() As Double = New Double(COEFCT) {}
        If IO.File.Exists(ProjParamsFile) Then
            Dim projinfo As gisTypes.ProjCS = tempproj.Read_prj_paramsFromAssociateFile(ProjParamsFile)
            ' A .prj without a GEOGCS name leaves GeogCS_Name as Nothing, and then param is not
            ' replaced.
            If Not IsNothing(projinfo.Geog_CS.GeogCS_Name) Then
                myparams(0) = projinfo.Geog_CS.Datum_.Spheroid_Major
                ' This is the inverse flattening, not the minor axis: slot 13 = -1 below sends
                ' sphdz down its caller-ellipsoid branch, where a value between 1 and 1000 is read
                ' as 1/f. For example, 6378137 and 298.257222101 give an r_minor of about
                ' 6356752.314.
                myparams(1) = projinfo.Geog_CS.Datum_.Spheroid_ivf
                Dim i As Int32
                ' Substring match, so one name can hit several rows, and later rows overwrite the
                ' slots earlier rows set. Example: 'transverse_mercator' contains both 'mercator'
                ' (row 13) and 'transverse_mercator' (row 24). Row 13 sets slot 4 from
                ' Central_Meridian, and row 24 sets it again and adds slot 2 from Scale_Factor and
                ' slot 5 from Latitude_Of_Origin.
                For i = 0 To proj_basename1.GetUpperBound(0)
                    If projinfo.ProjParams.Projection_Name.ToLower.Contains(proj_basename1(i)) Then
                        Dim j As Int32
                        For j = 0 To proj_param.GetUpperBound(1)
                            With projinfo.ProjParams
                                If Not IsNothing(proj_param(i, j)) Then
                                    ' Values stay in the units of the .prj, degrees for angles,
                                    ' and for_init converts slots 2 to 5 to radians. Names of the
                                    ' '?????' form match the empty cases below and set nothing.
                                    Select Case proj_param(i, j).ToLower
                                        Case "false_easting" : myparams(6) = .False_Easting
                                        Case "false_northing" : myparams(7) = .False_Northing
                                        Case "standard_parallel_1" : myparams(2) = .Standard_Parallel_1
                                        Case "standard_parallel_2" : myparams(3) = .Standard_Parallel_2
                                        Case "scale_factor" : myparams(2) = .Scale_Factor
                                        Case "central_meridian" : myparams(4) = .Central_Meridian
                                        Case "longitude_of_center" : myparams(4) = .Longitude_Of_Center
                                        Case "latitude_of_origin" : myparams(5) = .Latitude_Of_Origin
                                        Case "latitude_of_center" : myparams(5) = .Latitude_Of_Center
                                        Case "?????truescale"
                                        Case "?????longpol"
                                        Case "?????asclong"
                                        Case "?????height"
                                        Case "?????shapem"
                                        Case "?????incang"
                                    End Select
                                End If
                            End With
                        Next
                    End If
                Next
                Dim zeroparms(COEFCT - 1) As Double
                ' A negative code makes define_proj_params and sphdz take the ellipsoid from slots
                ' 0 and 1 instead of the spheroid table.
                myparams(13) = -1
                ' Exact-match lookup on the lowercased WKT name. Any name that is not one of the
                ' basenames gives 0, Geographic, for which for_proj computes nothing.
                Dim projnum As ProjectionType = tempproj.GetProjectionTypeNumber(projinfo.ProjParams.Projection_Name)
                myparams(14) = projnum
                param = myparams
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads a plain text file in which each label line is followed by a line holding its value,
    ''' and stores the value in the slot named for that label; a line with an unknown label is
    ''' skipped, and the line after it is read as a label. parm needs at least 17 entries, since
    ''' slots 0 to 16 are zeroed first. The slots follow the class layout: 2 to 12 projection
    ''' values, 13 spheroid code, 14 system code, 15 UTM zone.
    ''' </summary>
    Public Sub getprojparmsfromfile_old(ByVal afile As String, ByRef parm() As Double)
        Dim i As Int32 = 0

        For i = 0 To 16
            parm(i) = 0
        Next

        'read in a custom projection file
        Dim avariable As String
        Dim afilenum As Int32 = FreeFile()
        FileOpen(afilenum, afile, OpenMode.Input)
        While Not (EOF(afilenum))
            avariable = LineInput(afilenum)
            ' Labels are compared after ToLower, so case in the file does not matter, but wording
            ' and spacing must match exactly.
            Select Case avariable.ToLower
                Case "standard parallel", "standard parallel 1", "height of perspective point", _
                     "scale factor at central meridian", "scale factor at projection center", _
                     "landsat satellite number", "oblated equal area oval shape parameter m"
                    ' With Option Strict Off, the value line converts to Double at run time using
                    ' the current culture's number format, and a non-numeric line throws.
                    avariable = LineInput(afilenum) : parm(2) = avariable

                Case "standard parallel 2", "azimuth angle ne of center line", _
                     "orbit inclination at ascending node counter-clockwise of equator", _
                     "landsat path number (wrs-1) - landsat 1/2/3", "landsat path number (wrs-2) - landsat 4/5/7", _
                     "oblated equal area oval shape parameter n"
                    avariable = LineInput(afilenum) : parm(3) = avariable

                Case "longitude of central meridian", "longitude of projection center", _
                     "longitude of azimuth at central meridian", "longitude of ascending orbit at equator"
                    avariable = LineInput(afilenum) : parm(4) = avariable

                Case "latitude of projection origin", "latitude of projection center", "latitude of true scale"
                    avariable = LineInput(afilenum) : parm(5) = avariable

                Case "false easting" : avariable = LineInput(afilenum) : parm(6) = avariable
                Case "false northing" : avariable = LineInput(afilenum) : parm(7) = avariable

                Case "longitude of point 1 on center line", "period of satellite revolution in minutes", _
                     "oblated equal area oval rotation angle"
                    avariable = LineInput(afilenum) : parm(8) = avariable

                Case "latitude of point 1 on center line", "landsat ratio to compensate for confusion at northern end"
                    avariable = LineInput(afilenum) : parm(9) = avariable

                Case "longitude of point 2 on center line", "end of path flag for landsat (0=start;1=end)"
                    avariable = LineInput(afilenum) : parm(10) = avariable

                Case "latitude of point 2 on center line" : avariable = LineInput(afilenum) : parm(11) = avariable
                Case "parameter 13" : avariable = LineInput(afilenum) : parm(12) = avariable
                Case "spheroid code" : avariable = LineInput(afilenum) : parm(13) = avariable
                Case "projection system code" : avariable = LineInput(afilenum) : parm(14) = avariable
                Case "utm zone" : avariable = LineInput(afilenum) : parm(15) = avariable
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Copies the parallels and centre from a windisp header into slots 2 to 5, and maps the
    ''' header's projection number to a system code in slot 14. Of the mapped numbers, only 8 gives
    ''' a code for_proj can project (1, Albers); numbers without a mapping leave slot 14 unchanged.
    ''' Slots 0, 1, 6, 7, 13 and 15 are not touched.
    ''' </summary>
    Public Sub getprojparmsfromwindisphdr(ByVal awdheader As gisTypes.WindispHeader, ByRef parm() As Double)
        parm(2) = awdheader.parallel1
        parm(3) = awdheader.parallel2
        parm(4) = awdheader.longcenter
        parm(5) = awdheader.latcenter

        Select Case awdheader.projection
            Case 0 : parm(14) = 0 'geographic
            Case 1, 2, 5, 7
            Case 3 : parm(14) = 0 'geographic
            Case 4 : parm(14) = 12
            Case 6 : parm(14) = 11
            Case 8 : parm(14) = 1
            Case 9 : parm(14) = 5
        End Select
    End Sub

    ''' <summary>
    ''' Matching is exact and case-sensitive against the full names and the proj_basename1 strings,
    ''' and any other text returns the default 0, Geographic. For example, 'albers' returns 1, while
    ''' 'albers_conic_equal_area' returns 0.
    ''' </summary>
    Public Function GetProjectionTypeNumber(ByVal OfficialProjectionName As String) As ProjectionType
        Dim projnumber As ProjectionType
        Select Case OfficialProjectionName
            Case "Geographic", "geographic" : projnumber = ProjectionType.Geographic
            Case "Albers Conical Equal Area", "albers" : projnumber = ProjectionType.Albers_Conical_Equal_Area
            Case "Azimuthal Equidistant", "azimuthal" : projnumber = ProjectionType.Azimuthal_Equidistant
            Case "Equirectangular", "equirectangular" : projnumber = ProjectionType.Equirectangular
            Case "Equidistant Conic", "equidistant" : projnumber = ProjectionType.Equidistant_Conic
            Case "Interrupted Goode Homolosine", "goode" : projnumber = ProjectionType.Interrupted_Goode_Homolosine
            Case "Gnomonic", "gnomonic" : projnumber = ProjectionType.Gnomonic
            Case "General Vertical Near-Side Perspective", "perspective" : projnumber = ProjectionType.General_Vertical_Near_Side_Perspective
            Case "Hammer", "hammer" : projnumber = ProjectionType.Hammer
            Case "Hotine Oblique Mercator--HOM", "hotine" : projnumber = ProjectionType.Hotine_Oblique_Mercator__HOM
            Case "Interrupted Mollweide", "interrupted_mollweide" : projnumber = ProjectionType.Interrupted_Mollweide
            Case "Lambert Azimuthal Equal Area", "lambert_azimuthal" : projnumber = ProjectionType.Lambert_Azimuthal_Equal_Area
            Case "Lambert Conformal Conic", "lambert_conformal" : projnumber = ProjectionType.Lambert_Conformal_Conic
            Case "Mercator", "mercator" : projnumber = ProjectionType.Mercator
            Case "Miller Cylindrical", "miller" : projnumber = ProjectionType.Miller_Cylindrical
            Case "Mollweide", "mollweide" : projnumber = ProjectionType.Mollweide
            Case "Oblated Equal Area", "oblated" : projnumber = ProjectionType.Oblated_Equal_Area
            Case "Orthographic", "orthographic" : projnumber = ProjectionType.Orthographic
            Case "Polar Stereographic", "polar" : projnumber = ProjectionType.Polar_Stereographic
            Case "Polyconic", "polyconic" : projnumber = ProjectionType.Polyconic
            Case "Robinson", "robinson" : projnumber = ProjectionType.Robinson
            Case "Sinusoidal", "sinusoidal" : projnumber = ProjectionType.Sinusoidal
            Case "Space Oblique Mercator--SOM", "oblique_mercator" : projnumber = ProjectionType.Space_Oblique_Mercator__SOM
            Case "Stereographic", "stereographic" : projnumber = ProjectionType.Stereographic
            Case "Transverse Mercator", "transverse_mercator" : projnumber = ProjectionType.Transverse_Mercator
            Case "Universal Transverse Mercator", "universal_transverse_mercator" : projnumber = ProjectionType.Universal_Transverse_Mercator
            Case "Van der Grinten", "van_der_grinten" : projnumber = ProjectionType.Van_der_Grinten
            Case "Wagner IV", "wagner_IV" : projnumber = ProjectionType.Wagner_IV
            Case "Wagner VII", "wagner_VII" : projnumber = ProjectionType.Wagner_VII
        End Select
        Return projnumber
    End Function

    ''' <summary>
    ''' Builds the path from the same directory and base name with the extension .prj, so
    ''' 'scene.bil' maps to 'scene.prj' and a .prj path maps to itself. Returns Nothing when that
    ''' file is absent.
    ''' </summary>
    Public Function Read_prj_paramsFromAssociateFile(ByVal adatafilename As String) As gisTypes.ProjCS
        Dim filename As String = IO.Path.Combine(IO.Path.GetDirectoryName(adatafilename), IO.Path.GetFileNameWithoutExtension(adatafilename) & ".prj")
        If IO.File.Exists(filename) Then
            Return Read_prj_paramsFrom_prj_file(filename)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Parses a WKT .prj into a ProjCS. All lines are trimmed, joined and lowercased; the GEOGCS
    ''' section is cut out and read for datum, spheroid, prime meridian and angular unit, and the
    ''' rest is read for the projection name, its parameters and the linear unit. Names read back
    ''' are lowercase because of that lowercasing. Returns Nothing when the file does not exist.
    ''' </summary>
    Public Function Read_prj_paramsFrom_prj_file(ByVal aprjfile As String) As gisTypes.ProjCS
        Dim aprojcs As New gisTypes.ProjCS
        ' WKT separates its values with commas in every region.
        Dim delimiter As String = ","
        Dim projcsstringarray() As String

        If IO.File.Exists(aprjfile) Then

            Dim arcview As New ProgrammingUtilities
            Dim thisFileStream As New IO.FileStream(aprjfile, IO.FileMode.Open)
            Dim thisFileReader As New IO.StreamReader(thisFileStream)

            Dim istring As String
            Dim i As Int32 = 0
            ' Lines are collected in an array that grows one slot at a time, then joined without
            ' separators, so WKT split over several lines reads as one string.
            While Not (thisFileReader.EndOfStream)
                istring = thisFileReader.ReadLine
                istring = istring.Trim
                istring.Replace(vbTab, "")
                ReDim Preserve projcsstringarray(i)
                projcsstringarray(i) = istring
                i += 1
            End While

            Dim projcsstring As String
            For j As Int32 = 0 To projcsstringarray.GetUpperBound(0)
                projcsstring = projcsstring & projcsstringarray(j)
            Next

            thisFileReader.Close()
            ' Lowercasing here is why every Case label below is lowercase.
            Dim fullstr As String = projcsstring.ToLower

            ' fullstr is passed ByRef, and Extract_prj_paramset removes the GEOGCS section from
            ' it. parmset2 below therefore sees only the PROJCS level, and the UNIT found there is
            ' the projected unit, not the angular unit of GEOGCS.
            Dim geogcsstring As String = Extract_prj_paramset(fullstr, "geogcs", "[", "]")
            Dim parmset() As stringset = ExtractProjStringSets(geogcsstring, delimiter, "[", "]")
            With aprojcs.Geog_CS
                ' Each j is one comma-separated token. A keyword token also carries its quoted
                ' name in strings(1), and its numbers follow as separate tokens, which is why j+1
                ' and j+2 are read.
                For j As Int32 = 0 To parmset.GetUpperBound(0)
                    Dim strvalue As String = parmset(j).strings(0)
                    Select Case strvalue
                        Case "geogcs" : .GeogCS_Name = parmset(j).strings(1)
                        Case "datum" : .Datum_.Datum_Name = parmset(j).strings(1)
                        Case "spheroid"
                            .Datum_.Spheroid_Name = parmset(j).strings(1)
                            ' A value never shares a token with its keyword. The numbers of a
                            ' spheroid are strings(0) of the next two tokens. WKT writes them with
                            ' a decimal point in every region.
                            .Datum_.Spheroid_Major = Double.Parse(parmset(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                            .Datum_.Spheroid_ivf = Double.Parse(parmset(j + 2).strings(0), Globalization.CultureInfo.InvariantCulture)
                            ' Minor axis from the inverse flattening, b = a - a/ivf; 6378137 and
                            ' 298.257222101 give about 6356752.314. A sphere written with ivf 0
                            ' leaves Spheroid_Minor unset.
                            If .Datum_.Spheroid_ivf <> 0 Then .Datum_.Spheroid_Minor = .Datum_.Spheroid_Major - (.Datum_.Spheroid_Major / .Datum_.Spheroid_ivf)
                        Case "primem"
                            .PrimeM_Name = parmset(j).strings(1)
                            .PrimeM_Value = Double.Parse(parmset(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                        Case "unit"
                            .Unit_Name = parmset(j).strings(1)
                            .Unit_Value = Double.Parse(parmset(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                    End Select
                Next
            End With
            Dim parmset2() As stringset = ExtractProjStringSets(fullstr, delimiter, "[", "]")
            With aprojcs.ProjParams
                For j As Int32 = 0 To parmset2.GetUpperBound(0)
                    Dim strvalue As String = parmset2(j).strings(0)
                    Select Case strvalue
                        Case "projcs" : aprojcs.ProjCS_Name = parmset2(j).strings(1)
                        Case "projection" : .Projection_Name = parmset2(j).strings(1)
                        ' A parameter token's strings(1) is its name and its value is the next
                        ' token: parameter["false_easting",0.0] splits into {parameter,
                        ' false_easting} and {0.0}.
                        Case "parameter"
                            Dim thiscase As String = parmset2(j).strings(1)
                            Select Case thiscase
                                Case "scale_factor" : .Scale_Factor = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "longitude_of_center" : .Longitude_Of_Center = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "latitude_of_center" : .Latitude_Of_Center = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "false_easting" : .False_Easting = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "false_northing" : .False_Northing = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "central_meridian" : .Central_Meridian = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "standard_parallel_1" : .Standard_Parallel_1 = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "standard_parallel_2" : .Standard_Parallel_2 = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                                Case "latitude_of_origin" : .Latitude_Of_Origin = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                            End Select
                        Case "unit"
                            .Unit_Name = parmset2(j).strings(1)
                            .Unit_Value = Double.Parse(parmset2(j + 1).strings(0), Globalization.CultureInfo.InvariantCulture)
                    End Select
                Next
            End With
        Else
            Return Nothing
        End If
        Return aprojcs
    End Function

    ''' <summary>
    ''' Splits astring at each delimiter, splits each token at openingstr, and strips every
    ''' closingstr and double quote from the pieces. Example:
    ''' spheroid["grs_1980",6378137.0,298.257222101]] becomes {spheroid, grs_1980}, {6378137.0} and
    ''' {298.257222101}. Nesting is not kept, so callers rely on token order.
    ''' </summary>
    Public Function ExtractProjStringSets(ByVal astring As String, ByVal delimiter As String, ByVal openingstr As String, ByVal closingstr As String) As stringset()
        Dim params() As String = astring.Split(delimiter)
        Dim aset(params.GetUpperBound(0)) As stringset
        For i As Int32 = 0 To params.GetUpperBound(0)
            params(i) = params(i).Trim
            aset(i).strings = params(i).Split(openingstr)
            For j As Int32 = 0 To aset(i).strings.GetUpperBound(0)
                ' Removes one character per pass until none remain, so every ']' and every quote
                ' goes, not only the first.
                While aset(i).strings(j).Contains(closingstr)
                    Dim index As Int32 = aset(i).strings(j).IndexOf(closingstr)
                    aset(i).strings(j) = aset(i).strings(j).Remove(index, 1)
                End While
                While aset(i).strings(j).Contains(Chr(34))
                    Dim index As Int32 = aset(i).strings(j).IndexOf(Chr(34))
                    aset(i).strings(j) = aset(i).strings(j).Remove(index, 1)
                End While
            Next
        Next
        Return aset
    End Function

    ''' <summary>
    ''' Returns the text from the first occurrence of idstr through its matching closing bracket,
    ''' and removes that text from fullstr, which is ByRef. Example: with fullstr
    ''' 'geogcs[x[1]],unit[m]' and idstr 'geogcs' it returns 'geogcs[x[1]]' and leaves ',unit[m]'.
    ''' The length sum below assumes openingstr comes right after idstr, as it does in WKT.
    ''' </summary>
    Public Function Extract_prj_paramset(ByRef fullstr As String, ByVal idstr As String, ByVal openingstr As String, ByVal closingstr As String) As String
        Dim open1 As String
        Dim close1 As String
        Dim startpos As Int32
        Dim finish As Int32
        ' Picks a pair of characters absent from fullstr. Each bracket, once counted, is
        ' overwritten with one of them in the working copy substr, so the next IndexOf finds the
        ' next uncounted bracket; the returned text is cut from fullstr and never contains them.
        If fullstr.IndexOf("~") = -1 And fullstr.IndexOf("!") = -1 Then
            open1 = "~" : close1 = "!"
        ElseIf fullstr.IndexOf("@") = -1 And fullstr.IndexOf("#") = -1 Then
            open1 = "@" : close1 = "#"
        ElseIf fullstr.IndexOf("$") = -1 And fullstr.IndexOf("%") = -1 Then
            open1 = "$" : close1 = "%"
        ElseIf fullstr.IndexOf("^") = -1 And fullstr.IndexOf("&") = -1 Then
            open1 = "^" : close1 = "&"
        ElseIf fullstr.IndexOf("*") = -1 And fullstr.IndexOf("|") = -1 Then
            open1 = "*" : close1 = "|"
        ElseIf fullstr.IndexOf("'") = -1 And fullstr.IndexOf("?") = -1 Then
            open1 = "'" : close1 = "?"
        End If

        Dim idstr_index As Int32 = fullstr.IndexOf(idstr)
        Dim substr As String = fullstr.Substring(idstr_index)
        If Not fullstr.Contains(idstr) And Not (substr.Contains(openingstr) And substr.Contains(closingstr) AndAlso substr.IndexOf(closingstr) > substr.IndexOf(openingstr)) Then
            Return Nothing
        End If

        Dim open_i As Int32
        Dim close_i As Int32
        Dim open_count As Int32 = 0
        Dim close_count As Int32 = 0
        Dim next_op_i As Int32

        ' Counts brackets from idstr until the opening and closing counts balance. A closing
        ' bracket is counted when no '[' lies before it in substr.
        While Not (open_count = close_count And open_count <> 0)

            open_i = substr.IndexOf(openingstr)
            close_i = substr.IndexOf(closingstr)

            ' check for next opening
            next_op_i = substr.IndexOf(openingstr)
            If open_i <> -1 And close_i <> -1 And open_i < close_i Then
                open_count += 1
                substr = substr.Remove(open_i, 1)
                substr = substr.Insert(open_i, open1)
            End If

            If close_i <> -1 And (next_op_i = -1 Or close_i < next_op_i) Then
                close_count += 1
                substr = substr.Remove(close_i, 1)
                substr = substr.Insert(close_i, close1)
            End If

            If open_count = 1 And close_count = 0 Then startpos = open_i
            If open_count = close_count And open_count <> 0 Then finish = close_i
        End While

        ' startpos is the index of the first '[' in substr, which equals Len(idstr) when the
        ' bracket follows idstr directly. The length then reduces to finish + 1, covering idstr
        ' through the closing bracket; in the example above, finish is 11 and the length is 12.
        Dim extract_len As Int32 = finish - startpos + Len(idstr) + 1

        Dim extracted_str As String = fullstr.Substring(idstr_index, extract_len)
        fullstr = fullstr.Remove(idstr_index, extract_len)
        Return extracted_str
    End Function

    ''' <summary>
    ''' Derives a geographic grid header covering a projected image. It reads or builds the input
    ''' header, inverse-projects the four corners, averages the per-pixel span across and down into
    ''' one square cell size, and takes the bounding box of the corners as the extent. Only headers
    ''' are read; no pixels are touched.
    ''' </summary>
    Public Function get_reprojected_inverse_header(ByVal inp_projfname As String, Optional ByVal projectionparameters() As Double = Nothing, Optional ByVal projfile As String = "") As gisTypes.BilHeader
        'usage: get the header information for the inverse transformation of albers coordinates, necessary
        'for accurate geocorrection

        Dim mapView_bil As New gisTypes.BilHeader
        Dim albersview_bil As New gisTypes.BilHeader

        ' A windisp header gives a centre longitude/latitude and the pixel position of that
        ' centre, so the corner is found by forward-projecting the centre and stepping back by the
        ' centre's pixel offset times the cell size.
        Select Case MapIO.GetFileType(inp_projfname)
            Case gisTypes.GisDataType.Windisp
                Dim mywdh As gisTypes.WindispHeader = MapIO.ReadWindispheader(inp_projfname)
                getprojparmsfromwindisphdr(mywdh, outparm)
                albersview_bil.xdim = mywdh.DX
                albersview_bil.ydim = mywdh.DY
                Dim albers_xcenter, albers_ycenter As Double
                ' An existing forward set-up is reused through for_proj with slot 14 as the
                ' system; otherwise reproject_point_forward sets it up from outparm.
                If For_initialized Then
                    for_proj(mywdh.longcenter, mywdh.latcenter, albers_xcenter, albers_ycenter, outparm(14))
                Else
                    reproject_point_forward(mywdh.longcenter, mywdh.latcenter, albers_xcenter, albers_ycenter, outparm)
                End If
                albersview_bil.ulxmap = albers_xcenter - (mywdh.xcenter * albersview_bil.xdim)
                albersview_bil.ulymap = (mywdh.ycenter * albersview_bil.ydim) - albers_ycenter
                albersview_bil.nrows = mywdh.Height
                albersview_bil.ncols = mywdh.Width

            Case gisTypes.GisDataType.Bil
                albersview_bil = MapIO.ReadBil_HeaderFile(inp_projfname)
                ' Only slots 0 to 14 are copied, so projectionparameters needs at least 15 entries
                ' and outparm's slot 15 keeps its earlier value. projfile is consulted only when
                ' no array is given.
                If Not IsNothing(projectionparameters) Then
                    For w As Int32 = 0 To 14
                        outparm(w) = projectionparameters(w)
                    Next
                ElseIf IO.File.Exists(projfile) Then
                    GetProjParamsFromFile(projfile, outparm)
                End If
        End Select


        Dim blulx_alb, bluly_alb, blrx_alb, blry_alb, brulx_alb, bruly_alb, brlx_alb, brly_alb As Double
        ' Corners are taken in the order upper-left, upper-right, lower-right, lower-left, with
        ' the bottom edge at ulymap minus nrows*ydim. The first call sets up the inverse if
        ' needed; an existing set-up is kept whatever outparm now holds.
        reproject_point_inverse(albersview_bil.ulxmap, albersview_bil.ulymap, blulx_alb, bluly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap + (albersview_bil.ncols * albersview_bil.xdim), albersview_bil.ulymap, brulx_alb, bruly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap + (albersview_bil.ncols * albersview_bil.xdim), albersview_bil.ulymap - (albersview_bil.nrows * albersview_bil.ydim), brlx_alb, brly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap, albersview_bil.ulymap - (albersview_bil.nrows * albersview_bil.ydim), blrx_alb, blry_alb, outparm)

        ' calculate the average pixel size in latlong space
        mapView_bil.xdim = (((brlx_alb - blulx_alb) / albersview_bil.ncols) + ((bluly_alb - brly_alb) / albersview_bil.nrows)) / 2
        ' One square cell size serves both axes. Example: corners spanning 10 degrees of longitude
        ' over 1000 columns and 8 degrees of latitude over 1000 rows give (0.01 + 0.008)/2 = 0.009
        ' degrees per cell.
        mapView_bil.ydim = mapView_bil.xdim

        ' get appropriate limits for geocorrected image in latlong space
        Dim longarray(3) As Double
        longarray(0) = blulx_alb
        longarray(1) = blrx_alb
        longarray(2) = brulx_alb
        longarray(3) = brlx_alb
        ' Starts at the opposite extremes so the first corner always replaces them; ulxmap ends as
        ' the smallest corner longitude and, below, ulymap as the largest corner latitude.
        mapView_bil.ulxmap = Double.MaxValue ' lonmin
        Dim lonmax As Double = Double.MinValue
        Dim i As Int32
        For i = 0 To 3
            If longarray(i) < mapView_bil.ulxmap Then
                mapView_bil.ulxmap = longarray(i)
            End If
            If longarray(i) > lonmax Then
                lonmax = longarray(i)
            End If
        Next

        Dim latarray(3) As Double
        latarray(0) = bluly_alb
        latarray(1) = blry_alb
        latarray(2) = bruly_alb
        latarray(3) = brly_alb
        mapView_bil.ulymap = Double.MinValue 'latmax
        Dim latmin As Double = Double.MaxValue
        For i = 0 To 3
            If latarray(i) > mapView_bil.ulymap Then
                mapView_bil.ulymap = latarray(i)
            End If
            If latarray(i) < latmin Then
                latmin = latarray(i)
            End If
        Next

        mapView_bil.ncols = ProgrammingUtilities.CalcNumColsFromMinMaxLongitude(lonmax, mapView_bil.ulxmap, mapView_bil.xdim)
        mapView_bil.nrows = ProgrammingUtilities.CalcNumRowsFromMinMaxLatitude(mapView_bil.ulymap, latmin, mapView_bil.ydim)

        Return mapView_bil
    End Function

    ''' <summary>
    ''' Runs the same corner-and-extent derivation as get_reprojected_inverse_header, then passes
    ''' the resulting header to the overload that resamples the image.
    ''' </summary>
    Public Sub reproject_image_inverse(ByVal inp_projfname As String, ByVal out_latlongfilename As String, Optional ByVal projectionparameters() As Double = Nothing, Optional ByVal projfile As String = "")
        'usage: get the header information for the inverse transformation of albers coordinates, and transform image

        Dim mapView_bil As New gisTypes.BilHeader
        Dim albersview_bil As New gisTypes.BilHeader

        '   ll_xdim, ll_ydim: Grid spacing in the geographic coordinate system
        Select Case MapIO.GetFileType(inp_projfname)

            Case gisTypes.GisDataType.Windisp
                Dim mywdh As gisTypes.WindispHeader = MapIO.ReadWindispheader(inp_projfname)
                getprojparmsfromwindisphdr(mywdh, outparm)
                albersview_bil.xdim = mywdh.DX
                albersview_bil.ydim = mywdh.DY
                Dim albers_xcenter, albers_ycenter As Double
                If For_initialized Then
                    for_proj(mywdh.longcenter, mywdh.latcenter, albers_xcenter, albers_ycenter, outparm(14))
                Else
                    reproject_point_forward(mywdh.longcenter, mywdh.latcenter, albers_xcenter, albers_ycenter, outparm)
                End If
                albersview_bil.ulxmap = albers_xcenter - (mywdh.xcenter * albersview_bil.xdim)
                albersview_bil.ulymap = (mywdh.ycenter * albersview_bil.ydim) - albers_ycenter
                albersview_bil.nrows = mywdh.Height
                albersview_bil.ncols = mywdh.Width
                albersview_bil.nbits = 8

            Case gisTypes.GisDataType.Bil
                albersview_bil = MapIO.ReadBil_HeaderFile(inp_projfname)
                If Not IsNothing(projectionparameters) Then
                    For w As Int32 = 0 To 14
                        outparm(w) = projectionparameters(w)
                    Next
                ElseIf IO.File.Exists(projfile) Then
                    GetProjParamsFromFile(projfile, outparm)
                End If
        End Select

        Dim blulx_alb, bluly_alb, blrx_alb, blry_alb, brulx_alb, bruly_alb, brlx_alb, brly_alb As Double
        reproject_point_inverse(albersview_bil.ulxmap, albersview_bil.ulymap, blulx_alb, bluly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap + (albersview_bil.ncols * albersview_bil.xdim), albersview_bil.ulymap, brulx_alb, bruly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap + (albersview_bil.ncols * albersview_bil.xdim), albersview_bil.ulymap - (albersview_bil.nrows * albersview_bil.ydim), brlx_alb, brly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap, albersview_bil.ulymap - (albersview_bil.nrows * albersview_bil.ydim), blrx_alb, blry_alb, outparm)

        ' calculate the average pixel size in latlong space
        mapView_bil.xdim = (((brlx_alb - blulx_alb) / albersview_bil.ncols) + ((bluly_alb - brly_alb) / albersview_bil.nrows)) / 2
        mapView_bil.ydim = mapView_bil.xdim

        ' get appropriate limits for geocorrected image in latlong space
        Dim longarray(3) As Double
        longarray(0) = blulx_alb
        longarray(1) = blrx_alb
        longarray(2) = brulx_alb
        longarray(3) = brlx_alb
        mapView_bil.ulxmap = Double.MaxValue ' lonmin
        Dim lonmax As Double = Double.MinValue
        Dim i As Int32
        For i = 0 To 3
            If longarray(i) < mapView_bil.ulxmap Then
                mapView_bil.ulxmap = longarray(i)
            End If
            If longarray(i) > lonmax Then
                lonmax = longarray(i)
            End If
        Next

        Dim latarray(3) As Double
        latarray(0) = bluly_alb
        latarray(1) = blry_alb
        latarray(2) = bruly_alb
        latarray(3) = brly_alb
        mapView_bil.ulymap = Double.MinValue 'latmax
        Dim latmin As Double = Double.MaxValue
        For i = 0 To 3
            If latarray(i) > mapView_bil.ulymap Then
                mapView_bil.ulymap = latarray(i)
            End If
            If latarray(i) < latmin Then
                latmin = latarray(i)
            End If
        Next

        mapView_bil.ncols = ProgrammingUtilities.CalcNumColsFromMinMaxLongitude(lonmax, mapView_bil.ulxmap, mapView_bil.xdim)
        mapView_bil.nrows = ProgrammingUtilities.CalcNumRowsFromMinMaxLatitude(mapView_bil.ulymap, latmin, mapView_bil.ydim)

        ' The resampling overload reads the input header and parameters again itself, so only
        ' mapView_bil carries over from here.
        reproject_image_inverse(inp_projfname, out_latlongfilename, mapView_bil, projectionparameters, projfile)
    End Sub

    ''' <summary>
    ''' Keeps the averaged cell size, but uses the caller's geographic box in place of the corners'
    ''' bounding box; ncols and nrows are the box width and height divided by that cell size.
    ''' </summary>
    Public Sub reproject_image_inverse(ByVal inp_projfname As String, ByVal out_latlongfilename As String, ByVal outulx_geo As Double, ByVal outuly_geo As Double, ByVal outlrx_geo As Double, ByVal outlry_geo As Double, Optional ByVal projectionparameters() As Double = Nothing, Optional ByVal projfile As String = "")
        'usage: get the header information for the inverse transformation of albers coordinates, and transform image

        Dim mapView_bil As New gisTypes.BilHeader
        Dim albersview_bil As New gisTypes.BilHeader

        '   ll_xdim, ll_ydim: Grid spacing in the geographic coordinate system
        Select Case MapIO.GetFileType(inp_projfname)
            Case gisTypes.GisDataType.Windisp
                Dim mywdh As gisTypes.WindispHeader = MapIO.ReadWindispheader(inp_projfname)
                getprojparmsfromwindisphdr(mywdh, outparm)
                albersview_bil.xdim = mywdh.DX
                albersview_bil.ydim = mywdh.DY
                Dim albers_xcenter, albers_ycenter As Double
                If For_initialized Then
                    for_proj(mywdh.longcenter, mywdh.latcenter, albers_xcenter, albers_ycenter, outparm(14))
                Else
                    reproject_point_forward(mywdh.longcenter, mywdh.latcenter, albers_xcenter, albers_ycenter, outparm)
                End If
                albersview_bil.ulxmap = albers_xcenter - (mywdh.xcenter * albersview_bil.xdim)
                albersview_bil.ulymap = (mywdh.ycenter * albersview_bil.ydim) - albers_ycenter
                albersview_bil.nrows = mywdh.Height
                albersview_bil.ncols = mywdh.Width
                albersview_bil.nbits = 8

            Case gisTypes.GisDataType.Bil
                albersview_bil = MapIO.ReadBil_HeaderFile(inp_projfname)
                If Not IsNothing(projectionparameters) Then
                    For s As Int32 = 0 To 14
                        outparm(s) = projectionparameters(s)
                    Next
                ElseIf IO.File.Exists(projfile) Then
                    GetProjParamsFromFile(projfile, outparm)
                End If
        End Select

        Dim blulx_alb, bluly_alb, blrx_alb, blry_alb, brulx_alb, bruly_alb, brlx_alb, brly_alb As Double
        reproject_point_inverse(albersview_bil.ulxmap, albersview_bil.ulymap, blulx_alb, bluly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap + (albersview_bil.ncols * albersview_bil.xdim), albersview_bil.ulymap, brulx_alb, bruly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap + (albersview_bil.ncols * albersview_bil.xdim), albersview_bil.ulymap - (albersview_bil.nrows * albersview_bil.ydim), brlx_alb, brly_alb, outparm)
        reproject_point_inverse(albersview_bil.ulxmap, albersview_bil.ulymap - (albersview_bil.nrows * albersview_bil.ydim), blrx_alb, blry_alb, outparm)

        ' calculate the average pixel size in latlong space
        mapView_bil.xdim = (((brlx_alb - blulx_alb) / albersview_bil.ncols) + ((bluly_alb - brly_alb) / albersview_bil.nrows)) / 2
        mapView_bil.ydim = mapView_bil.xdim

        ' get appropriate limits for geocorrected image in latlong space
        mapView_bil.ulxmap = outulx_geo
        mapView_bil.ulymap = outuly_geo
        mapView_bil.ncols = (outlrx_geo - outulx_geo) / mapView_bil.xdim
        mapView_bil.nrows = (outuly_geo - outlry_geo) / mapView_bil.ydim

        reproject_image_inverse(inp_projfname, out_latlongfilename, mapView_bil, projectionparameters, projfile)
    End Sub

    ''' <summary>
    ''' Reads a vector file through amapIO and reprojects it with the set overload; returns Nothing
    ''' when the read reports failure.
    ''' </summary>
    Public Function reproject_vectorset_forward(ByVal inpvectorfile As String, Optional ByVal projparams() As Double = Nothing, Optional ByVal projfile As String = "") As gisTypes.VectorMapSet
        Dim avectorset As New gisTypes.VectorMapSet
        If amapIO.ReadVectorFile(avectorset, inpvectorfile) Then
            Dim asubset As gisTypes.VectorMapSet = reproject_vectorset_forward(avectorset, projparams, projfile)
            Return asubset
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' File-reading wrapper for reproject_vectorset_inverse; returns Nothing when the read reports
    ''' failure.
    ''' </summary>
    Public Function reproject_vectorset_inverse(ByVal inpvectorfile As String, Optional ByVal projparams() As Double = Nothing, Optional ByVal projfile As String = "") As gisTypes.VectorMapSet
        Dim avectorset As New gisTypes.VectorMapSet
        If amapIO.ReadVectorFile(avectorset, inpvectorfile) Then
            Dim asubset As gisTypes.VectorMapSet = reproject_vectorset_inverse(avectorset, projparams, projfile)
            Return asubset
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Forward-projects every vertex, each feature's bounding corners and the map's UL and LR
    ''' corners from degrees to map coordinates. Parameters come from projfile first, and
    ''' projectionparameters then overwrite as many slots as that array has; On Error Resume Next
    ''' ignores a failed file read and leaves outparm as it was.
    ''' </summary>
    Public Function reproject_vectorset_forward(ByVal input_vecset As gisTypes.VectorMapSet, Optional ByVal projectionparameters() As Double = Nothing, Optional ByVal projfile As String = "") As gisTypes.VectorMapSet
        If projfile <> "" Then
            On Error Resume Next
            GetProjParamsFromFile(projfile, outparm)
            On Error GoTo 0
        End If
        Dim i, j As Int32
        If Not IsNothing(projectionparameters) Then
            ' Copies every slot of the given array, so its upper bound must not exceed outparm's:
            ' 16, or 15 once GetProjParamsFromFile has replaced outparm.
            For i = 0 To projectionparameters.GetUpperBound(0)
                outparm(i) = projectionparameters(i)
            Next
        End If

        Dim ullonlat, lrlonlat As gisTypes.MapPoint
        ' Results go into side arrays sized to the 1-based counts, with index 0 unused, and are
        ' copied back only after every projection has run.
        Dim ulxyalb(input_vecset.NumFeatures), lrxyalb(input_vecset.NumFeatures) As gisTypes.MapPoint
        Dim allvertices(2, input_vecset.TotalNumVertices) As Double

        ' This call sets up the forward projection if needed; the calls after it use for_proj
        ' directly with slot 14 as the system code, so they rely on that set-up.
        reproject_point_forward(input_vecset.MapUL.x, input_vecset.MapUL.y, ullonlat.x, ullonlat.y, outparm)
        for_proj(input_vecset.MapLR.x, input_vecset.MapLR.y, lrlonlat.x, lrlonlat.y, outparm(14))

        ' FeatureVertices row 1 holds x (longitude) and row 2 holds y (latitude), in columns 1 to
        ' TotalNumVertices.
        For j = 1 To input_vecset.TotalNumVertices
            for_proj(input_vecset.FeatureVertices(1, j), input_vecset.FeatureVertices(2, j), allvertices(1, j), allvertices(2, j), outparm(14))
        Next

        For i = 1 To input_vecset.NumFeatures
            for_proj(input_vecset.FeatureUL(i).x, input_vecset.FeatureUL(i).y, ulxyalb(i).x, ulxyalb(i).y, outparm(14))
            for_proj(input_vecset.FeatureLR(i).x, input_vecset.FeatureLR(i).y, lrxyalb(i).x, lrxyalb(i).y, outparm(14))
        Next

        input_vecset.MapUL.x = ullonlat.x
        input_vecset.MapUL.y = ullonlat.y
        input_vecset.MapLR.x = lrlonlat.x
        input_vecset.MapLR.y = lrlonlat.y
        For j = 1 To input_vecset.TotalNumVertices
            input_vecset.FeatureVertices(1, j) = allvertices(1, j)
            input_vecset.FeatureVertices(2, j) = allvertices(2, j)
        Next
        For i = 1 To input_vecset.NumFeatures
            input_vecset.FeatureUL(i).y = ulxyalb(i).y
            input_vecset.FeatureUL(i).x = ulxyalb(i).x
            input_vecset.FeatureLR(i).y = lrxyalb(i).y
            input_vecset.FeatureLR(i).x = lrxyalb(i).x
        Next

        Return input_vecset
    End Function

    ''' <summary>
    ''' Mirror of reproject_vectorset_forward from map coordinates back to degrees, with the same
    ''' parameter order and the same 1-based side arrays.
    ''' </summary>
    Public Function reproject_vectorset_inverse(ByVal input_vecset As gisTypes.VectorMapSet, Optional ByVal projectionparameters() As Double = Nothing, Optional ByVal projfile As String = "") As gisTypes.VectorMapSet

        If projfile <> "" Then
            On Error Resume Next
            GetProjParamsFromFile(projfile, outparm)
            On Error GoTo 0
        End If
        Dim i, j As Int32
        If Not IsNothing(projectionparameters) Then
            For i = 0 To projectionparameters.GetUpperBound(0)
                outparm(i) = projectionparameters(i)
            Next
        End If
        Dim ullonlat, lrlonlat As gisTypes.MapPoint
        Dim ulxyalb(input_vecset.NumFeatures), lrxyalb(input_vecset.NumFeatures) As gisTypes.MapPoint
        Dim allvertices(2, input_vecset.TotalNumVertices) As Double

        reproject_point_inverse(input_vecset.MapUL.x, input_vecset.MapUL.y, ullonlat.x, ullonlat.y, outparm)
        ' inv_proj takes its outputs first, so lrlonlat receives the result and MapLR supplies the
        ' input.
        inv_proj(lrlonlat.x, lrlonlat.y, input_vecset.MapLR.x, input_vecset.MapLR.y, outparm(14))

        For j = 1 To input_vecset.TotalNumVertices
            inv_proj(allvertices(1, j), allvertices(2, j), input_vecset.FeatureVertices(1, j), input_vecset.FeatureVertices(2, j), outparm(14))
        Next

        For i = 1 To input_vecset.NumFeatures
            inv_proj(ulxyalb(i).x, ulxyalb(i).y, input_vecset.FeatureUL(i).x, input_vecset.FeatureUL(i).y, outparm(14))
            inv_proj(lrxyalb(i).x, lrxyalb(i).y, input_vecset.FeatureLR(i).x, input_vecset.FeatureLR(i).y, outparm(14))
        Next

        input_vecset.MapUL.x = ullonlat.x
        input_vecset.MapUL.y = ullonlat.y
        input_vecset.MapLR.x = lrlonlat.x
        input_vecset.MapLR.y = lrlonlat.y
        For j = 1 To input_vecset.TotalNumVertices
            input_vecset.FeatureVertices(1, j) = allvertices(1, j)
            input_vecset.FeatureVertices(2, j) = allvertices(2, j)
        Next
        For i = 1 To input_vecset.NumFeatures
            input_vecset.FeatureUL(i).y = ulxyalb(i).y
            input_vecset.FeatureUL(i).x = ulxyalb(i).x
            input_vecset.FeatureLR(i).y = lrxyalb(i).y
            input_vecset.FeatureLR(i).x = lrxyalb(i).x
        Next

        Return input_vecset
    End Function

    ''' <summary>
    ''' Resamples a projected raster onto the geographic grid in out_hdr by inverse mapping. Each
    ''' output cell's longitude/latitude is forward-projected into the input's map coordinates,
    ''' turned into an input row and column, and that pixel is copied, with 255 where the point
    ''' falls outside the input. Input may be windisp or BIL: 8-bit data is read as bytes, anything
    ''' else as shorts. The output is written as Short values.
    ''' </summary>
    Public Sub reproject_image_inverse(ByVal inp_projfname As String, ByVal out_latlongfilename As String, ByVal out_hdr As gisTypes.BilHeader, Optional ByVal projectionparameters() As Double = Nothing, Optional ByVal projfile As String = "")
        'usage: reproject product with albers projection projection to  geographic projection
        '/* Input file name format:  LLLLLmmddyy.b
        '    where LLLLL  = data type (AVHRR product type, 5 letters)
        '    mm = month (2 numbers)
        '    dd = day (2 numbers)
        '    yy = year (2 numbers)
        '
        '    A header file (LLLLLmmddyy.H) is generated as:
        '      first line    = width, height, depth
        '      second line   = linear buffer
        '      Third          = second order buffer
        '      fourth line   = number of replicants
        '   ll_xdim, ll_ydim: Grid spacing in the geographic coordinate system

        Dim myamapIO As New MapIO
        Dim input_wdh As gisTypes.WindispHeader
        Dim inputhdr_bil As New gisTypes.BilHeader
        Dim inputArray() As Byte
        Dim inputshortArray() As Short
        Dim outidx, i, j As Int32
        Dim fill_value As Byte = 255
        Dim geo_x, geo_y, albers_y As Double
        Dim albers_x As Double

        ' projfile is applied first and projectionparameters second, so the array wins on any slot
        ' both supply; a windisp header afterwards overwrites slots 2 to 5 and possibly 14.
        If projfile <> "" Then
            On Error Resume Next
            GetProjParamsFromFile(projfile, outparm)
            On Error GoTo 0
        End If
        If Not IsNothing(projectionparameters) Then
            For i = 0 To projectionparameters.GetUpperBound(0)
                outparm(i) = projectionparameters(i)
            Next
        End If

        ' The file type decides how the input header and pixels are read.
        Select Case myamapIO.GetFileType(inp_projfname)
            Case gisTypes.GisDataType.Windisp
                input_wdh = myamapIO.ReadWindispheader(inp_projfname)
                getprojparmsfromwindisphdr(input_wdh, outparm)
                inputhdr_bil.xdim = input_wdh.DX
                inputhdr_bil.ydim = input_wdh.DY
                Dim input_xcenter, input_ycenter As Double
                If For_initialized Then
                    for_proj(input_wdh.longcenter, input_wdh.latcenter, input_xcenter, input_ycenter, outparm(14))
                Else
                    reproject_point_forward(input_wdh.longcenter, input_wdh.latcenter, input_xcenter, input_ycenter, outparm)
                End If
                inputhdr_bil.ulxmap = input_xcenter - (input_wdh.xcenter * inputhdr_bil.xdim)
                inputhdr_bil.ulymap = (input_wdh.ycenter * inputhdr_bil.ydim) - input_ycenter
                inputhdr_bil.nrows = input_wdh.Height
                inputhdr_bil.ncols = input_wdh.Width
                inputhdr_bil.nbits = 8
                myamapIO.ReadWindispImageTo1DArray(inp_projfname, inputArray)

            Case gisTypes.GisDataType.Bil
                inputhdr_bil = myamapIO.ReadBil_HeaderFile(inp_projfname)
                If Not IsNothing(projectionparameters) Then
                    For i = 0 To 14
                        outparm(i) = projectionparameters(i)
                    Next
                ElseIf IO.File.Exists(projfile) Then
                    Read_prj_paramsFrom_prj_file(projfile)
                End If

                ' 8-bit BIL goes into the byte array and anything else into the Short array; the
                ' sampling loop chooses between them with the same test.
                If inputhdr_bil.nbits = 8 Then
                    myamapIO.ReadAnyBilImageTo1D_ByteArray(inp_projfname, inputArray)
                Else
                    myamapIO.ReadAnyBilImageTo1D_ShortArray(inp_projfname, inputshortArray)
                End If
        End Select

        ' The rounded values are used both for walking the grid and in the header written at the
        ' end.
        out_hdr.xdim = Math.Round(out_hdr.xdim, 5)
        out_hdr.ydim = Math.Round(out_hdr.ydim, 5)

        out_hdr.ulymap = Math.Round(out_hdr.ulymap, 5)
        out_hdr.ulxmap = Math.Round(out_hdr.ulxmap, 5)

        'create outarray
        Dim outarray(out_hdr.ncols * out_hdr.nrows - 1) As Short

        ' Its x/y result is overwritten just below. What matters is that reproject_point_forward
        ' runs set-up when none exists, since the loop calls for_proj directly.
        If For_initialized Then
            for_proj(out_hdr.ulxmap, out_hdr.ulymap, geo_x, geo_y, outparm(14))
        Else
            reproject_point_forward(out_hdr.ulxmap, out_hdr.ulymap, geo_x, geo_y, outparm)
        End If

        'Loop thrugh geo projection and get albers projection values

        'center of albers grid cell
        geo_y = out_hdr.ulymap
        ' Rows run north to south: geo_y starts at ulymap and drops by ydim per row, and geo_x
        ' restarts at ulxmap on each row and grows by xdim per column.
        For i = 0 To out_hdr.nrows - 1

            geo_x = out_hdr.ulxmap

            ' Row-major output: cell (i, j) lands at i*ncols + j.
            outidx = i * out_hdr.ncols
            For j = 0 To out_hdr.ncols - 1

                '*GEO to ALBERS
                for_proj(geo_x, geo_y, albers_x, albers_y, outparm(14))

                '*ALBERS to input ROW,COL
                Dim fcol, frow As Double
                ' Fractional column and row in the input grid. Example: with input ulxmap
                ' -1000000, xdim 1000 and albers_x -995400, fcol is 4.6.
                fcol = (albers_x - inputhdr_bil.ulxmap) / inputhdr_bil.xdim + 0.0
                frow = (inputhdr_bil.ulymap - albers_y) / inputhdr_bil.ydim + 0.0
                Dim wind_col, wind_row As Int32
                ' CType rounds to the nearest whole number (ties to even), so an fcol of 4.6
                ' selects column 5.
                wind_col = CType(fcol, Int32)
                wind_row = CType(frow, Int32)

                'test the albers result record to see if it makes sense
                If (wind_col >= inputhdr_bil.ncols) Or (wind_col < 0) Or (wind_row >= inputhdr_bil.nrows) Or (wind_row < 0) Then
                    ' Any index outside the input grid gets fill_value, 255, so points that
                    ' project off the image are marked instead of being read out of range.
                    outarray(outidx + j) = fill_value
                ElseIf inputhdr_bil.nbits = 8 Then
                    outarray(outidx + j) = inputArray((wind_row * inputhdr_bil.ncols) + wind_col)
                Else
                    outarray(outidx + j) = inputshortArray((wind_row * inputhdr_bil.ncols) + wind_col)
                End If

                geo_x = geo_x + out_hdr.xdim
            Next 'next column of current row

            'increment the grid cell for latitude for the row by a latitude step
            geo_y = geo_y - out_hdr.ydim
        Next 'next row

        'Write output file 'NOTE:  headers must be setup to print the data uncommon to each file type
        myamapIO.WriteArrayToOptimumIntBilFile(out_latlongfilename, outarray, out_hdr)
    End Sub

    ''' <summary>
    ''' Windisp-only variant that writes bytes. It uses the same grid walk, fill value and index
    ''' test as the general resampler, keeps the input dimensions in local variables, and rounds the
    ''' header values with ProgrammingUtilities.RoundtoSignificant instead of Math.Round.
    ''' </summary>
    Public Sub reproject_image_inverse_original_albers_for_windisp(ByVal inp_albersfname As String, ByVal inp_file_type As String, ByVal out_latlongfilename As String, ByVal out_hdr As gisTypes.BilHeader, ByVal projfile As String)
        'usage: reproject product with albers projection projection to  geographic projection
        'This generates files for windisp.  We need this because like a rotated grid, windisp cannot
        'Be read linearly.

        '/* Input file name format:  LLLLLmmddyy.b
        '    where LLLLL  = data type (AVHRR product type, 5 letters)
        '    mm = month (2 numbers)
        '    dd = day (2 numbers)
        '    yy = year (2 numbers)
        '
        '    A header file (LLLLLmmddyy.H) is generated as:
        '      first line    = width, height, depth
        '      second line   = linear buffer
        '      Third          = second order buffer
        '      fourth line   = number of replicants
        '   ll_xdim, ll_ydim: Grid spacing in the geographic coordinate system

        Dim input_wdh As gisTypes.WindispHeader
        Dim outidx, i, j As Int32
        Dim albers_xdim, albers_ydim As Double
        Dim albers_ulx, albers_uly As Double
        Dim albers_height, albers_width As Int32
        Dim fill_value As Byte = 255
        Dim geo_x, geo_y, albers_y As Double
        Dim albers_x As Double

        If projfile <> "" Then
            On Error Resume Next
            GetProjParamsFromFile(projfile, outparm)
            On Error GoTo 0
        End If

        If inp_file_type = "windisp" Then
            input_wdh = MapIO.ReadWindispheader(inp_albersfname)
            getprojparmsfromwindisphdr(input_wdh, outparm)
            albers_xdim = input_wdh.DX
            albers_ydim = input_wdh.DY
            Dim albers_xcenter, albers_ycenter As Double
            If For_initialized Then
                for_proj(input_wdh.longcenter, input_wdh.latcenter, albers_xcenter, albers_ycenter, outparm(14))
            Else
                reproject_point_forward(input_wdh.longcenter, input_wdh.latcenter, albers_xcenter, albers_ycenter, outparm)
            End If
            albers_ulx = albers_xcenter - (input_wdh.xcenter * albers_xdim)
            albers_uly = (input_wdh.ycenter * albers_ydim) - albers_ycenter
            albers_height = input_wdh.Height
            albers_width = input_wdh.Width
        End If

        out_hdr.xdim = ProgrammingUtilities.RoundtoSignificant(out_hdr.xdim, 5)
        out_hdr.ydim = ProgrammingUtilities.RoundtoSignificant(out_hdr.ydim, 5)
        out_hdr.ulymap = ProgrammingUtilities.RoundtoSignificant(out_hdr.ulymap, 5)
        out_hdr.ulxmap = ProgrammingUtilities.RoundtoSignificant(out_hdr.ulxmap, 5)

        'create outarray
        Dim outarray(out_hdr.ncols * out_hdr.nrows - 1) As Byte

        ' Sized from the header's width and height before the read, one byte per pixel.
        Dim inputArray(albers_width * albers_height - 1) As Byte
        MapIO.ReadWindispImageTo1DArray(inp_albersfname, inputArray)

        If For_initialized Then
            for_proj(out_hdr.ulxmap, out_hdr.ulymap, geo_x, geo_y, outparm(14))
        Else
            reproject_point_forward(out_hdr.ulxmap, out_hdr.ulymap, geo_x, geo_y, outparm)
        End If

        'Loop thrugh geo projection and get albers projection values

        'center of albers grid cell
        geo_y = out_hdr.ulymap
        For i = 0 To out_hdr.nrows - 1

            geo_x = out_hdr.ulxmap

            outidx = i * out_hdr.ncols
            For j = 0 To out_hdr.ncols - 1

                '*GEO to ALBERS
                for_proj(geo_x, geo_y, albers_x, albers_y, outparm(14))

                '*ALBERS to windisp ROW,COL
                Dim fcol, frow As Double
                fcol = (albers_x - albers_ulx) / albers_xdim + 0.0
                frow = (albers_uly - albers_y) / albers_ydim + 0.0
                Dim wind_col, wind_row As Int32
                wind_col = CType(fcol, Int32)
                wind_row = CType(frow, Int32)

                'test the albers result record to see if it makes sense
                If (wind_col >= albers_width) Or (wind_col < 0) Or (wind_row >= albers_height) Or (wind_row < 0) Then
                    outarray(outidx + j) = fill_value
                Else
                    outarray(outidx + j) = inputArray((wind_row * albers_width) + wind_col)
                End If

                geo_x = geo_x + out_hdr.xdim
            Next 'next column of current row

            'increment the grid cell for latitude for the row by a latitude step
            geo_y = geo_y - out_hdr.ydim
        Next 'next row

        'Write output file 'NOTE:  headers must be setup to print the data uncommon to each file type
        MapIO.writeArrayToBilFile(out_latlongfilename, outarray, out_hdr)
    End Sub

    ''' <summary>
    ''' Arcsine from arctangent: asin(t) = atan(t / sqrt(1 - t^2)). At t = 1 or -1 the division
    ''' gives infinity and Math.Atan returns +/-pi/2; outside that range sqrt yields NaN, which
    ''' asinz prevents by clamping first.
    ''' </summary>
    Private Function asin(ByVal theta As Double) As Double
        asin = Math.Atan((theta) / (Math.Sqrt(-theta * theta + 1)))
    End Function

    ''' <summary>
    ''' acos(t) = atan(-t / sqrt(1 - t^2)) + pi/2, with 2*atan(1) being pi/2. Example: t = 0 gives
    ''' pi/2, and t = 1 gives atan(-infinity) + pi/2 = 0.
    ''' </summary>
    Private Function acos(ByVal theta As Double) As Double
        acos = (Math.Atan(-(theta) / (Math.Sqrt(-theta * theta + 1))) + 2 * (Math.Atan(1)))
    End Function

    ''' <summary>
    ''' Clamps to [-1, 1], so a value pushed just past 1 by rounding, such as 0.5*qs near a pole in
    ''' phi1z, gives +/-pi/2 instead of NaN.
    ''' </summary>
    Public Function asinz(ByVal con As Double) As Double
        If (Math.Abs(con) > 1) Then
            If (con > 1) Then
                con = 1
            Else
                con = -1
            End If
        End If
        asinz = asin(con)
    End Function

    ' Function to compute the constant small m which is the radius of
    ' a parallel of latitude, phi, divided by the semimajor axis. 
    '*****************************************************************************
    Private Function msfnz(ByVal eccent As Double, ByVal sinphi As Double, ByVal cosphi As Double) As Double
        Dim con As Double
        con = eccent * sinphi
        ' On a sphere (eccent 0) this is just cos(phi). The Albers set-up squares it to get ms1
        ' and ms2.
        msfnz = cosphi / (Math.Pow(1 - con * con, 0.5))
    End Function

    ' Function to compute the function qsfn. 
    '*****************************************************************************
    Private Function qsfnz(ByVal eccent As Double, ByVal sinphi As Double, ByVal cosphi As Double) As Double
        Dim con As Double
        ' Below this eccentricity the log term would divide by nearly zero. 2*sin(phi) is the
        ' spherical value the formula tends to, for example 2 at the north pole.
        If (eccent > 1.0E-7) Then
            con = eccent * sinphi
            qsfnz = (1 - eccent * eccent) * (sinphi / (1 - con * con) - (0.5 / eccent) * Math.Log((1 - con) / (1 + con)))
        Else
            qsfnz = 2 * sinphi
        End If
    End Function

    ' Function to compute phi1, the latitude for the inverse of the
    ' Albers Conical Equal-Area projection. 
    '*****************************************************************************
    Private Function phi1z(ByVal eccent As Double, ByVal qs As Double, ByRef flag As Integer) As Double
        ' Starts from the spherical answer asin(qs/2) and refines it up to 25 times, stopping when
        ' a step is at most 1e-7 radians. If it does not converge it reports through p_error, sets
        ' flag to 1 and returns -1, and alberinv passes that flag back as its result.
        Dim phi As Double
        Dim sinpi As Double
        Dim cospi As Double
        Dim con As Double
        Dim com As Double
        Dim dphi As Double
        Dim i As Int32
        phi = asinz(0.5 * qs)
        ' A sphere needs no iteration, because the start value is already exact.
        If (eccent < EPSLN) Then
            phi1z = phi
            Return phi1z
        End If
        Dim eccnts As Double = eccent * eccent
        i = 1
        Do
            sinpi = Math.Sin(phi)
            cospi = Math.Cos(phi)
            con = eccent * sinpi
            com = 1 - con * con
            dphi = 0.5 * com * com / cospi * (qs / (1 - eccnts) - sinpi / com + 0.5 / eccent * Math.Log((1 - con) / (1 + con)))
            phi = phi + dphi
            If (Math.Abs(dphi) <= 0.0000001) Then
                phi1z = phi
                Return phi1z
            End If
            i = i + 1
        Loop While i <= 25
        p_error("Convergence AN_ERROR", "phi1z-conv")
        flag = 1
        phi1z = -1
    End Function

    ' Function to print error messages when file errors occur. 
    '*****************************************************************************
    'The C function prototype of output fucntions call:  p_error(ptr, what, where);
    Private Sub p_error(ByRef what As String, ByRef where As String)
        ' Both reporting flags start False and are set only by init, so until init runs p_error
        ' and the report subs output nothing.
        If terminal_e Then Console.WriteLine(where, what)

        ' Uses append mode and a fresh FreeFile unit per message, closed at once, so messages pile
        ' up across calls and no unit stays open.
        If file_e Then
            fptr_e = FreeFile()
            FileOpen(fptr_e, err_file, OpenMode.Append)
            PrintLine(fptr_e, where + ", " + what)
            FileClose(fptr_e)
            fptr_e = 0
        End If
    End Sub

    '/* Function receives the output method flags and two file names as its
    '        arguments.  The flag and file names are put in the local variables
    '        in this module. Function returns OK if no error.   */
    '*****************************************************************************

    Private Function init(ByVal ipr As Int32, ByVal jpr As Int32, ByRef efile As String, _
                          ByRef pfile As String) As Int32
        ' Sets the error-report flags from ipr and the parameter-report flags from jpr. A file
        ' mode with an empty file name returns 6 at once, so a failure on ipr leaves the jpr flags
        ' as they were. Success returns OK (0).
        Dim what, where As String

        If (ipr = GEO_TERM) Then
            terminal_e = True
            file_e = False
        ElseIf (ipr = GEO_FILE) Then
            terminal_e = False
            If (Len(efile) = 0) Then
                init = 6
                Exit Function
            End If
            file_e = True
            err_file = efile
        ElseIf (ipr = 2) Then
            terminal_e = True
            If (Len(efile) = 0) Then
                file_e = False
                what = "Output file name not specified"
                where = "report-file"
                p_error(what, where)
                init = 6
                Exit Function
            End If
            file_e = True
            err_file = efile
        Else
            terminal_e = False
            file_e = False
        End If

        If (jpr = GEO_TERM) Then
            terminal_p = True
            file_p = False
        ElseIf (jpr = GEO_FILE) Then
            terminal_p = False
            If (Len(pfile) = 0) Then
                init = 6
                Exit Function
            End If
            file_p = True
            parm_file = pfile
        ElseIf (jpr = 2) Then
            terminal_p = True
            If (Len(pfile) = 0) Then
                file_p = False
                where = "Output file name not specified"
                what = "report-file"
                p_error(where, what)
                init = 6
                Exit Function
            End If
            file_p = True
            parm_file = pfile
        Else
            terminal_p = False
            file_p = False
        End If
        init = OK
    End Function

    '/* Function closes output files.                           */
    '*****************************************************************************
    Private Sub close_file()
        ' Each writer resets its unit to 0 after closing, so this closes only a unit left open by
        ' a write that did not complete.
        If (fptr_e <> 0) Then
            FileClose(fptr_e)
        End If
        If (fptr_p <> 0) Then
            FileClose(fptr_p)
        End If
    End Sub

    'Function to write title  */
    '*****************************************************************************
    'The C function prototype of output fucntions call:  ptitle (ptr, A)
    Private Sub ptitle(ByRef a As String)
        ' The report subs from here to pblank share one pattern: console output when terminal_p is
        ' True and an appended line in parm_file when file_p is True. Angles arrive in radians and
        ' are printed in degrees through R2D.
        If (terminal_p) Then
            Console.WriteLine(vbCrLf + "PROJECTION PARAMETERS:" + a + vbCrLf)
        End If

        ' Opened and closed per call, as in p_error. Resetting fptr_p to 0 keeps close_file
        ' from closing a unit twice.
        If (file_p) Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, vbCrLf + "PROJECTION PARAMETERS: " + a + vbCrLf)
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report the radius defining the reference ellipsoid. 
    '*****************************************************************************
    Private Sub radius2(ByVal A As Double, ByVal B As Double)
        ' Axes are printed as given, in meters, with no unit conversion.
        If terminal_p Then
            Console.WriteLine("Semi-Major Axis of Ellipsoid: " + CStr(A) + " meters")
            Console.WriteLine("Semi-Minor Axis of Ellipsoid: " + CStr(B) + " meters")
        End If

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "Semi-Major Axis of Ellipsoid: " + CStr(A) + " meters")
            PrintLine(fptr_p, "Semi-Minor Axis of Ellipsoid: " + CStr(B) + " meters")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report the center longitude of the map. 
    '*****************************************************************************
    Private Sub cenlon(ByVal A As Double)
        If terminal_p Then Console.WriteLine("Longitude of Center: " + CStr(A * R2D) + " degrees")

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "Longitude of Center: " + CStr(A * R2D) + " degrees")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report the central meridian. 
    '*****************************************************************************
    Private Sub cenlonmer(ByVal A As Double)
        If terminal_p Then Console.WriteLine("Longitude of Central Meridian: " + CStr(A * R2D) + " degrees")

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "Longitude of Central Meridian: " + CStr(A * R2D) + " degrees")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report the center latitude of the map. 
    '*****************************************************************************
    Private Sub cenlat(ByVal A As Double)
        If terminal_p Then Console.WriteLine("Latitude of Center: " + CStr(A * R2D) + " degrees")

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "Latitude of Center: " + CStr(A * R2D) + " degrees")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report the center latitude of the map
    ' (if projection has an origin). 
    '*****************************************************************************
    Private Sub origin(ByVal A As Double)
        If terminal_p Then Console.WriteLine("Latitude of Origin: " + CStr(A * R2D) + " degrees")

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "Latitude of Origin: " + CStr(A * R2D) + " degrees")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    '*****************************************************************************
    Private Sub stanparl(ByVal A As Double, ByVal B As Double)
        If terminal_p Then
            Console.WriteLine("1st Standard Parallel: " + CStr(A * R2D) + " degrees")
            Console.WriteLine("2st Standard Parallel: " + CStr(B * R2D) + " degrees")
        End If

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "1st Standard Parallel: " + CStr(A * R2D) + " degrees")
            PrintLine(fptr_p, "2st Standard Parallel: " + CStr(B * R2D) + " degrees")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report the standard parallel of the map. 
    '*****************************************************************************
    Private Sub stparl1(ByVal A As Double)
        If terminal_p Then Console.WriteLine("Standard Parallel: " + CStr(A * R2D) + " degrees")

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "Standard Parallel: " + CStr(A * R2D) + " degrees")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    '*****************************************************************************
    Private Sub offsetp(ByVal A As Double, ByVal B As Double)
        ' Offsets are printed as given, in meters, without the R2D scaling the angle reports use.
        If terminal_p Then
            Console.WriteLine("False Easting: " + CStr(A) + " meters")
            Console.WriteLine("False Northing: " + CStr(B) + " meters")
        End If

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "False Easting: " + CStr(A) + " meters")
            PrintLine(fptr_p, "False Northing: " + CStr(B) + " meters")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report a measurement value with string argument.
    '*****************************************************************************
    Private Sub genrpt(ByVal A As Double, ByVal S As String)
        If terminal_p Then Console.WriteLine(S + " " + CStr(A))

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, S + " " + CStr(A))
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    '*****************************************************************************
    Private Sub genrpt_long(ByVal A As Double, ByVal S As String)
        If terminal_p Then Console.WriteLine(S + " " + CStr(A))

        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, S + " " + CStr(A))
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to report a blank line. 
    '*****************************************************************************
    Private Sub pblank()
        If terminal_p Then Console.WriteLine("")
        If file_p Then
            fptr_p = FreeFile()
            FileOpen(fptr_p, parm_file, OpenMode.Append)
            PrintLine(fptr_p, "")
            FileClose(fptr_p)
            fptr_p = 0
        End If
    End Sub

    ' Function to compute latitude from the isometric latitude. 
    '*****************************************************************************
    Private Function phi2z(ByVal eccent As Double, ByVal ts As Double, ByRef flag As Integer) As Double
        ' Inverts tsfnz. It starts from the spherical latitude pi/2 - 2*atan(ts) and repeats the
        ' ellipsoidal correction, stopping when a step is at most EPSLN; the loop runs at most 16
        ' times (N_CHECK 0 to 15). On failure it reports, sets flag to 2 and returns 2. On a
        ' sphere the correction is 0 at once, so ts = 1 gives 0, the equator.
        Dim eccnth As Double
        Dim Phi As Double
        Dim N_CHECK As Integer
        Dim Dphi As Double
        Dim con As Double

        flag = 0
        eccnth = 0.5 * eccent
        Phi = HALF_PI - 2 * Math.Atan(ts)
        N_CHECK = 0
        Do
            con = eccent * Math.Sin(Phi)
            ' ((1-con)/(1+con))^(e/2) is the factor tsfnz divides out; applying it moves Phi
            ' toward the latitude whose t equals ts.
            Dphi = HALF_PI - 2 * Math.Atan(ts * (Math.Pow(((1.0 - con) / (1.0 + con)), eccnth))) - Phi
            Phi = Phi + Dphi
            If (Math.Abs(Dphi) <= EPSLN) Then
                phi2z = Phi
                Exit Function
            End If
            N_CHECK = N_CHECK + 1
        Loop While N_CHECK <= COEFCT
        p_error("Convergence AN_ERROR", "phi2z-conv")
        flag = 2
        phi2z = 2
    End Function

    ' Function to compute latitude, longitude and false easting/northing
    ' from the meridional distance for the polyconic projection. 
    '****************************************************************************
    Private Function phi3z(ByVal ml As Double, ByVal e0 As Double, ByVal e1 As Double, _
                           ByVal e2 As Double, ByVal e3 As Double, ByRef flag As Integer) As Double
        Dim phi As Double
        Dim dphi As Double
        Dim i As Int32

        ' Solves mlfn(phi) = ml for phi by fixed-point steps starting at phi = ml. e0 to e3 are
        ' the series coefficients from e0fn to e3fn; the parameter e3 hides the eccentricity
        ' field. It runs up to 16 steps, and on failure flag and the result are both 3.
        phi = ml
        For i = 0 To 15
            dphi = (ml + (e1 * Math.Sin(2 * phi)) - (e2 * Math.Sin(4 * phi)) + (e3 * Math.Sin(6 * phi))) / e0 - phi
            phi = phi + dphi
            If (Math.Abs(dphi) <= EPSLN) Then
                flag = 0
                phi3z = phi
                Exit Function
            End If
        Next
        p_error("Latitude failed to converge after 15 iterations", "PHI3Z-CONV")
        flag = 3
        phi3z = 3
    End Function

    ' Function to compute constants for the Polyconic projection. 
    '*****************************************************************************
    Private Function phi4z(ByVal eccent As Double, ByVal e0 As Double, ByVal e1 As Double, _
                           ByVal e2 As Double, ByVal e3 As Double, ByVal A As Double, _
                           ByVal B As Double, ByRef c As Double, ByRef phi As Double) As Double
        Dim sinphi As Double
        Dim tanphi As Double
        Dim ml As Double
        Dim MO1 As Double
        Dim sin2phi As Double
        Dim f As Double
        Dim g As Double
        Dim dphi As Double
        Dim i As Int32

        ' Iterates the latitude from A and B for up to COEFCT (15) steps and returns it through
        ' phi, with the tangent-based term through c. The parameter c hides the class field c, so
        ' the field is not changed. Returns 0 on convergence and 4 after reporting a failure.
        phi = A
        For i = 1 To COEFCT
            sinphi = Math.Sin(phi)
            tanphi = Math.Tan(phi)

            c = tanphi * Math.Pow((1 - eccent * sinphi * sinphi), 0.5)
            sin2phi = Math.Sin(2 * phi)
            ml = e0 * phi - e1 * sin2phi + e2 * Math.Sin(4 * phi) - e3 * Math.Sin(6 * phi)
            MO1 = e0 - 2 * e1 * Math.Cos(2 * phi) + 4 * e2 * Math.Cos(4 * phi) - 6 * e3 * Math.Cos(6 * phi)
            f = 2 * ml + c * (ml * ml + B) - 2 * A * (c * ml + 1)
            g = eccent * sin2phi * (ml * ml + B - 2 * A * ml) / (2 * c)
            dphi = 2 * (A - ml) * (c * MO1 - 2 / sin2phi) - 2 * MO1
            dphi = f / (g + dphi)
            phi = phi + dphi
            If (Math.Abs(dphi) <= EPSLN) Then
                phi4z = 0
                Exit Function
            End If
        Next
        p_error("Lattitude failed to converge", "phi4z-conv")
        phi4z = 4
    End Function

    'Function to convert northing/easting values of packed degree format 
    'to packed degree format.  
    ' An example of packed degree format is -dddmmss.sss 
    '*****************************************************************************
    Private Function pakcz(ByVal pak As Double) As Double
        Dim sign_w As String
        Dim temp As Double
        Dim Deg As Int32
        Dim Min As Int32
        Dim Sec As Double

        ' Repacks a DDDMMSS.ss value into the DDDMMMSSS.sss layout that paksz reads: degrees come
        ' from dividing by 10000 and minutes from dividing by 100, then they are shifted by
        ' 1000000 and 1000. Example: 1234530 (123 degrees 45 minutes 30 seconds) gives 123045030.
        ' The sign is removed first and restored at the end.
        sign_w = " "
        If pak < 0 Then sign_w = "-"
        temp = Math.Abs(pak)
        Deg = CLng((temp / 10000.0) + 0.001)
        temp = temp - (Deg * 10000)
        Min = CLng((temp / 100.0) + 0.001)
        Sec = temp - (Min * 100)
        temp = Deg * 1000000.0 + Min * 1000.0 + Sec

        If sign_w = "-" Then temp = -temp

        pakcz = temp
    End Function

    ' Function to convert packed degree format (i.e. DDDMMMSSS) to degrees 
    ' packed degree format is -dddmmsss.sss where the - (minus) 
    ' is optional for westerly values.  The east-west designation 
    ' is controlled by the NORTHING/EASTING parameters and the sign of   
    ' the input value.  DDD is degress (0 to 180 degrees).  
    ' MM is minutes (0 to 60).  SS.SSS is seconds (0 to 60.00). 
    '*****************************************************************************
    Private Function paksz(ByVal ang As Double, ByRef iflg As Int32) As Double
        'ang = packed degree format angle
        'iflg = error flag */

        Dim deg, min_Renamed, sec, sign_w As Double
        Dim temp_ang, ss As Double
        Dim ideg, imin As Int32

        ' Converts DDDMMMSSS.sss to decimal degrees. Example: 123045030 splits into 123 degrees,
        ' 45 minutes and 30 seconds, then (123*3600 + 45*60 + 30)/3600 = 123.758333. Degrees over
        ' 360, minutes over 60 or seconds over 60 are reported, set iflg to 1116 and return -1.
        iflg = 0
        temp_ang = ang
        If (temp_ang < 0) Then
            sign_w = -1
        Else
            sign_w = 1
        End If

        temp_ang = Math.Abs(temp_ang)
        ss = 1000000.0
        ideg = CLng(temp_ang / ss)
        If (ideg > 360) Then
            p_error("Illegal DMS field", "paksz-deg")
            iflg = 1116
            paksz = -1
            Exit Function
        End If

        deg = ideg
        temp_ang = temp_ang - (deg * ss)

        ss = 1000.0
        ' Minutes are the thousands part of the remainder, so 45030 gives 45 and leaves 30
        ' seconds.
        imin = CType(CType(temp_ang, Int64) / ss, Int32)
        If (imin > 60) Then
            p_error("Illegal DMS field", "paksz-min")
            iflg = 1116
            paksz = -1
            Exit Function
        End If

        min_Renamed = imin
        temp_ang = temp_ang - (min_Renamed * ss)

        If (temp_ang > 60) Then
            p_error("Illegal DMS field", "paksz-sec")
            iflg = 1116
            paksz = -1
            Exit Function
        End If

        sec = temp_ang
        temp_ang = sign_w * (deg * 3600 + min_Renamed * 60 + sec)
        deg = temp_ang / 3600
        paksz = deg
    End Function

    ' Function to convert from radians t ddmmss.sss (dms format)   
    '*****************************************************************************
    Private Function pakr2dm(ByVal pak As Double)
        Dim sign_w As String
        Dim temp As Double
        Dim Deg As Int32, Min As Int32
        Dim Sec As Double

        ' Converts radians to degrees, splits the value into whole degrees, minutes and seconds,
        ' and packs them as degrees*1000000 + minutes*1000 + seconds, the layout paksz reads; the
        ' sign goes onto the packed value.
        pak = pak * R2D

        sign_w = " "
        If (pak < 0) Then
            sign_w = "-"
        End If

        temp = Math.Abs(pak)
        Deg = CLng(temp)
        temp = (temp - Deg) * 60
        Min = CLng(temp)
        Sec = (temp - Min) * 60
        temp = Deg * 1000000.0 + Min * 1000.0 + Sec
        If (sign_w = "-") Then temp = -temp
        pakr2dm = temp
    End Function

    ' Function to compute constant small t for use in sevral coordinate 
    ' transformation equations. 
    '*****************************************************************************
    Private Function tsfnz(ByVal eccent As Double, ByVal phi As Double, ByVal sinphi As Double) As Double
        Dim con As Double
        Dim com As Double
        Dim ts As Double

        ' Computes t = tan((pi/2 - phi)/2) / ((1 - e*sin(phi))/(1 + e*sin(phi)))^(e/2), which
        ' phi2z inverts. At the equator sin(phi) = 0 makes the divisor 1, so t = tan(pi/4) = 1.
        con = eccent * sinphi
        com = 0.5 * eccent
        con = Math.Pow(((1 - con) / (1 + con)), com)
        ts = Math.Tan(0.5 * (HALF_PI - phi)) / con
        tsfnz = ts
    End Function

    'change to VB.NET from SIGN in math.h of C
    Private Function sign(ByVal x As Double) As Double
        ' Zero counts as positive and returns 1.
        If x < 0 Then
            sign = -1
        Else
            sign = 1
        End If
    End Function

    '	//THIS FUNCTION FIXES 360 INPUTS AND MAKES THEM 0s
    '*****************************************************************************
    Private Function adjust_lon(ByVal x As Double) As Double
        ' Wraps a longitude in radians into [-pi, pi] in at most five passes. Example: 200 degrees
        ' is 3.4907 rad, |x/pi| = 1.11 rounds to 1, so x becomes 3.4907 - 6.2832 = -2.7925 rad,
        ' that is -160 degrees.
        Dim count As Integer = 0
        While (count <= 4)
            If Math.Abs(x) <= PI Then Exit While
            If CLng(Math.Abs(x / PI)) < 2 Then
                x = x - (sign(x) * TWO_PI)
            ElseIf (CType(Math.Abs(x / TWO_PI), Int64) < MAXLONG) Then
                ' Removes whole turns, with CType rounding the turn count to the nearest whole
                ' number; the loop then checks the range again. Example: 20 rad is 3.18 turns,
                ' which rounds to 3 and leaves 1.150 rad.
                x = x - (CType((x / TWO_PI), Int64) * TWO_PI)
            ElseIf (CType(Math.Abs(x / (MAXLONG * TWO_PI)), Int64) < MAXLONG) Then
                x = x - (CType((x / (MAXLONG * TWO_PI)), Int64) * (MAXLONG * TWO_PI))
            ElseIf (CType(Math.Abs(x / (DBLLONG * TWO_PI)), Int64) < MAXLONG) Then
                x = x - (CType((x / (DBLLONG * TWO_PI)), Int64) * (DBLLONG * TWO_PI))
            Else
                x = x - (sign(x) * TWO_PI)
            End If
            count = count + 1
        End While

        adjust_lon = x
    End Function

    ' Function to compute the constants e0, e1, e2, and e3 which are used
    ' in a series for calculating the distance along the meridian from
    ' the equator to a given latitude. 
    '*****************************************************************************
    Private Function e0fn(ByVal x As Double) As Double
        ' e0 to e3 are the coefficients of the series mlfn uses for meridian distance, each a
        ' polynomial in x = es. For a sphere, x = 0 gives e0 = 1 and e1 = e2 = e3 = 0, so mlfn
        ' returns phi itself.
        e0fn = 1 - 0.25 * x * (1 + x / 16 * (3 + 1.25 * x))
    End Function

    '*************************************************************************

    Private Function e1fn(ByVal x As Double) As Double
        e1fn = 0.375 * x * (1 + 0.25 * x * (1 + 0.46875 * x))
    End Function

    '*************************************************************************
    Private Function e2fn(ByVal x As Double) As Double
        e2fn = 0.05859375 * x * x * (1 + 0.75 * x)
    End Function

    '*************************************************************************
    Private Function e3fn(ByVal x As Double) As Double
        e3fn = x * x * x * 0.011393229166666666 ' (35.0/3072.0)
    End Function

    '*****************************************************************************
    Private Function e4fn(ByVal x As Double) As Double
        Dim num As Double
        Dim dnum As Double
        Dim den As Double

        num = 1 + x
        dnum = 1 - x
        ' sqrt((1+x)^(1+x) * (1-x)^(1-x)) with x the eccentricity; x = 0 gives 1.
        den = (num ^ num) * (dnum ^ dnum)

        e4fn = den ^ 0.5
    End Function

    ' Function to compute the meridian distance. 
    '*****************************************************************************
    Private Function mlfn(ByVal e0 As Double, ByVal e1 As Double, ByVal e2 As Double, _
                          ByVal e3 As Double, ByVal phi As Double) As Double
        ' Meridian distance from the equator divided by the semi-major axis; multiply by r_major
        ' to get meters. phi3z solves this same expression backwards.
        mlfn = e0 * phi - e1 * Math.Sin(2 * phi) + e2 * Math.Sin(4 * phi) - e3 * Math.Sin(6 * phi)
    End Function

    ' Function to compute UTM Zone for a given longitude. 
    '*****************************************************************************
    Private Function calc_utm_zone(ByVal lon As Double) As Double
        ' Counts 6-degree bands from -180 for a longitude in degrees and returns the count as
        ' Double. CType to Int64 rounds to the nearest whole number, ties to even.
        calc_utm_zone = CType(((lon + 180) / 6) + 1, Int64)
    End Function

    ''' <summary>
    ''' Copies slots 2 to 12 into both outparm and inparm, so forward and inverse set-ups see the
    ''' same values. Slots 0 and 1 come from the spheroid tables only for a code of 0 or more; a
    ''' negative code leaves both arrays' slots 0 and 1 as they were.
    ''' </summary>
    Private Sub define_proj_params_old(ByVal spheroidcode As Int32, ByVal p3 As Double, ByVal p4 As Double, _
                                   ByVal p5 As Double, ByVal p6 As Double, ByVal p7 As Double, _
                                   ByVal p8 As Double, ByVal p9 As Double, ByVal p10 As Double, _
                                   ByVal p11 As Double, ByVal p12 As Double, ByVal p13 As Double)
        If (spheroidcode >= 0) Then
            outparm(0) = major(spheroidcode)
            outparm(1) = minor(spheroidcode)
        End If

        outparm(2) = p3
        outparm(3) = p4
        outparm(4) = p5
        outparm(5) = p6
        outparm(6) = p7
        outparm(7) = p8
        outparm(8) = p9
        outparm(9) = p10
        outparm(10) = p11
        outparm(11) = p12
        outparm(12) = p13

        If (spheroidcode >= 0) Then
            inparm(0) = major(spheroidcode)
            inparm(1) = minor(spheroidcode)
        End If

        inparm(2) = p3
        inparm(3) = p4
        inparm(4) = p5
        inparm(5) = p6
        inparm(6) = p7
        inparm(7) = p8
        inparm(8) = p9
        inparm(9) = p10
        inparm(10) = p11
        inparm(11) = p12
        inparm(12) = p13
    End Sub

    ''' <summary>
    ''' Array form of define_proj_params_old. A code of 0 or more takes the axes from major and
    ''' minor; a negative code takes slots 0 and 1 from param, which sphdz later interprets by size.
    ''' param needs at least 13 entries, and slots 13 and up are not copied.
    ''' </summary>
    Private Sub define_proj_params(ByVal spheroidcode As Int32, ByVal param() As Double)
        If (spheroidcode >= 0) Then
            outparm(0) = major(spheroidcode)
            outparm(1) = minor(spheroidcode)
        Else
            outparm(0) = param(0)
            outparm(1) = param(1)
        End If

        outparm(2) = param(2)
        outparm(3) = param(3)
        outparm(4) = param(4)
        outparm(5) = param(5)
        outparm(6) = param(6)
        outparm(7) = param(7)
        outparm(8) = param(8)
        outparm(9) = param(9)
        outparm(10) = param(10)
        outparm(11) = param(11)
        outparm(12) = param(12)

        If (spheroidcode >= 0) Then
            inparm(0) = major(spheroidcode)
            inparm(1) = minor(spheroidcode)
        Else
            inparm(0) = param(0)
            inparm(1) = param(1)
        End If

        inparm(2) = param(2)
        inparm(3) = param(3)
        inparm(4) = param(4)
        inparm(5) = param(5)
        inparm(6) = param(6)
        inparm(7) = param(7)
        inparm(8) = param(8)
        inparm(9) = param(9)
        inparm(10) = param(10)
        inparm(11) = param(11)
        inparm(12) = param(12)
    End Sub

    '**************************************************************************************************
    ' for_init initializes the forward projection routines
    '********************************************************************
    Private Sub for_init(ByVal outsys As Int32, ByVal outzone As Int32, ByRef outparm() As Double, _
                         ByVal outspheroid As Int32, ByRef fn27 As String, ByRef fn83 As String, ByRef iflg As Int32)
        ' Resolves the ellipsoid into r_major, r_minor and radius through sphdz and stores the
        ' false offsets. It then converts the system's angle slots from degrees to radians and
        ' hands them to that system's init routine, whose result code goes into iflg. Only systems
        ' 1 and 21 have a set-up, but any code still marks the forward side as initialized.
        sphdz(outspheroid, outparm, r_major, r_minor, radius)

        false_easting = outparm(6)
        false_northing = outparm(7)

        '0: proj_params[0] = sxdim;	  /* x map unit size (scale factor) */
        '1: proj_params[1] = sydim;	  /* y map unit size (scale factor) */
        '2: proj_params[2] = parm1;	  /* ALBERS: first standard parallel */
        '3: proj_params[3] = parm2;	  /* ALBERS: second standard parallel */
        '4: proj_params[4] = parm3;	  /* ALBERS: center longitude (rel. Gr.) */
        '5: proj_params[5] = origin_lat;	  /* ALBERS: center latitude */
        '6: proj_params[6] = parm4;	  /* ALBERS: false easting */
        '7: proj_params[7] = parm5;	  /* ALBERS: false northing */
        '8: proj_params[8] = ullon;	  /* box boundries */
        '9: proj_params[9] = ullat;
        '10: proj_params[10] = lrlon;
        '11: proj_params[11] = lrlat;

        Select Case outsys
            Case 1 '"Albers Conical Equal Area"

                std_parallel1 = outparm(2) * D2R
                std_parallel2 = outparm(3) * D2R
                lat_origin = outparm(5) * D2R
                center_long = outparm(4) * D2R
                iflg = alberforint(r_major, r_minor, std_parallel1, std_parallel2, center_long, lat_origin, _
                                          false_easting, false_northing)
            Case 21 '"Sinusoidal"
                ' Sinusoidal uses slot 0 as the sphere radius, replacing the radius sphdz set; for
                ' spheroid code 20 that is 6371007.181 m.
                radius = outparm(0)
                center_long = outparm(4) * D2R
                iflg = sinforint(radius, center_long, false_easting, false_northing)
            ' Codes 0 and 22 to 31 get no set-up here, and for_proj has no equations for them
            ' either.
            Case 0
            Case 22
            Case 23
            Case 24
            Case 25
            Case 26
            Case 27
            Case 28
            Case 29
            Case 30
            Case 31
        End Select

        For_initialized = True
    End Sub

    ''' <summary>
    ''' Resolves the ellipsoid from inparm and sets up Albers through albinvinit. The Sinusoidal
    ''' branch reads the radius and centre from outparm and uses sinforint; define_proj_params
    ''' writes the same values into outparm and inparm, so the two agree when set through it.
    ''' </summary>
    Private Sub inv_init(ByVal insys As Int32, ByVal inzone As Int32, ByRef inparm() As Double, _
                         ByVal inspheroid As Int32, ByVal fn27 As String, ByRef fn83 As String, ByRef iflg As Int32)
        sphdz(inspheroid, inparm, r_major, r_minor, radius)

        false_easting = inparm(6)
        false_northing = inparm(7)

        Select Case insys
            Case 1 '"Albers Conical Equal Area"
                std_parallel1 = inparm(2) * D2R
                std_parallel2 = inparm(3) * D2R
                center_long = inparm(4) * D2R
                lat_origin = inparm(5) * D2R

                iflg = albinvinit(r_major, r_minor, std_parallel1, std_parallel2, center_long, lat_origin, _
                                          false_easting, false_northing)
            Case 21 '"Sinusoidal"
                radius = outparm(0)
                center_long = outparm(4) * D2R
                iflg = sinforint(radius, center_long, false_easting, false_northing)
            Case 0
            Case 22
            Case 23
            Case 24
            Case 25
            Case 26
            Case 27
            Case 28
            Case 29
            Case 30
            Case 31
        End Select

        Inv_initialized = True
    End Sub

    ''' <summary>
    ''' Computes the same constants as alberforint (es, e3, ns0, c, rh, lon_center and the offsets)
    ''' in the same way. Standard parallels symmetric about the equator only raise a message box
    ''' here and the set-up goes on, whereas alberforint stops with an error.
    ''' </summary>
    Private Function albinvinit(ByVal r_maj As Double, ByVal r_min As Double, ByVal lat1 As Double, _
                                ByVal lat2 As Double, ByVal lon0 As Double, ByVal lat0 As Double, _
                                ByVal false_east As Double, ByVal false_north As Double) As Int32
        Dim sin_po, cos_po As Double
        Dim con, ms1, ms2 As Double
        Dim qs0, qs1, qs2 As Double
        Dim temp As Double

        false_easting = false_east
        false_northing = false_north

        lon_center = lon0 '      /* Place parameters in static storage for common use */

        If (Math.Abs(lat1 + lat2) < EPSLN) Then
            MsgBox("Equal latitudes for Standard Parallels on opposite sides of equator", MsgBoxStyle.Exclamation, "AN_ERROR")
        End If

        r_major = r_maj

        r_minor = r_min

        '  /* Standard IF 27 ellipsoid parameters and projection constants */
        temp = r_minor / r_major

        es = 1.0 - Math.Pow(temp, 2)

        e3 = Math.Pow(es, 0.5)

        sin_po = Math.Sin(lat1)

        cos_po = Math.Cos(lat1)

        con = sin_po
        ms1 = msfnz(e3, sin_po, cos_po)
        qs1 = qsfnz(e3, sin_po, cos_po)

        sin_po = Math.Sin(lat2)
        cos_po = Math.Cos(lat2)
        ms2 = msfnz(e3, sin_po, cos_po)
        qs2 = qsfnz(e3, sin_po, cos_po)

        sin_po = Math.Sin(lat0)
        cos_po = Math.Cos(lat0)
        qs0 = qsfnz(e3, sin_po, cos_po)

        ' Distinct parallels give the secant cone constant (ms1^2 - ms2^2)/(qs2 - qs1); a single
        ' parallel falls back to sin(lat1), which was kept in con.
        If (Math.Abs(lat1 - lat2) > EPSLN) Then
            ns0 = (ms1 * ms1 - ms2 * ms2) / (qs2 - qs1)
        Else
            ns0 = con
        End If

        c = ms1 * ms1 + ns0 * qs1
        ' rh is the projected radius of the origin latitude; with it, a point at lat0 on the
        ' central meridian maps to y = false_northing.
        rh = r_major * Math.Pow((c - ns0 * qs0), 0.5) / ns0
        albinvinit = 0
    End Function

    ' inverse projection for ALBERS: calculates lat,long from x,y
    Private Function alberinv(ByVal x As Double, ByVal y As Double, ByRef lon As Double, ByRef lat As Double) As Int32
        'global variables:'
        'false_easting    
        'false_northing   
        'lon_center                
        'r_major          
        'e3               
        'es               
        'rh               
        'ns0              
        'c                
        'uses '
        '     phi1z, adjust_lon
        Dim rh1, qs, con, theta As Double
        ' Undoes alberfor: it removes the false offsets, rebuilds rh1 and theta from x and y,
        ' recovers qs from rh1, and turns qs back into a latitude with phi1z.
        Dim flag As Integer = 0

        x = x - false_easting
        ' The forward equation set y = rh - rh1*cos(theta) + false_northing, so rh - y +
        ' false_northing equals rh1*cos(theta).
        y = rh - y + false_northing
        ' rh1 takes the sign of ns0, so rh1*ns0 below is positive for either cone orientation.
        If (ns0 >= 0) Then
            rh1 = Math.Pow(x * x + y * y, 0.5)
            con = 1
        Else
            rh1 = -Math.Pow(x * x + y * y, 0.5)
            con = -1
        End If

        theta = 0
        If (rh1 <> 0) Then
            theta = Math.Atan(con * x / (con * y))
        End If

        ' Inverts rh1 = r_major*sqrt(c - ns0*qs)/ns0 to get qs.
        con = rh1 * ns0 / r_major
        qs = (c - con * con) / ns0
        If (e3 >= EPSLN) Then
            ' con here is qs at a pole, 1 - (1-es)/(2e)*ln((1-e)/(1+e)). When |qs| matches it the
            ' point lies on a pole, and the latitude is set directly instead of iterating.
            con = 1 - 0.5 * (1 - es) * Math.Log((1 - e3) / (1 + e3)) / e3
            If (Math.Abs(Math.Abs(con) - Math.Abs(qs)) > EPSLN) Then
                lat = phi1z(e3, qs, flag)
                If (flag <> 0) Then
                    alberinv = flag
                    Exit Function
                End If
            ElseIf (qs >= 0) Then
                lat = HALF_PI
            Else
                lat = -HALF_PI
            End If
        Else
            lat = phi1z(e3, qs, flag)
            If (flag <> 0) Then
                alberinv = flag
                Exit Function
            End If
        End If

        lon = adjust_lon(theta / ns0 + lon_center)
        ' Result: in radians
        alberinv = OK
    End Function

    ' Initialize forward equations for the Albers Conical Equal Area projection.
    ' This function is based on the Fortran version contained in Survey Review, Vol. No. 31, Part No. 240
    ' provided by the Surveyor General's Office, Bureau of Land Management on Feb 26,1994. 
    '*****************************************************************************
    Private Function alberforint(ByVal r_maj As Double, ByVal r_min As Double, ByVal lat1 As Double, _
                                 ByVal lat2 As Double, ByVal lon0 As Double, ByVal lat0 As Double, _
                                 ByVal false_east As Double, ByVal false_north As Double) As Int32
        'Purpose: Stores initialization variables for albers
        Dim sin_po, cos_po As Double
        ' Derives the Albers constants from the ellipsoid, both standard parallels and the origin,
        ' and stores them in the shared fields used by alberfor and alberinv. Parallels symmetric
        ' about the equator make ms1 = ms2 and qs1 = -qs2, hence ns0 = 0, which rh would divide
        ' by; so it reports and returns PROJCT (31) without touching es, ns0, c or rh.
        Dim con, ms1, ms2 As Double
        Dim qs0, qs1, qs2, temp As Double

        false_easting = false_east
        false_northing = false_north

        lon_center = lon0 '      /* Place parameters in Global variables*/
        'assumes ellipsoidal transformations */
        If (Math.Abs(lat1 + lat2) < EPSLN) Then
            p_error("Equal latitudes for St. Parallels on opposite sides of equator", "alber-forinit")
            alberforint = PROJCT
            Exit Function
        End If

        r_major = r_maj
        r_minor = r_min

        '/* Standard IF 27 ellipsoid parameters and projection constants */
        temp = r_minor / r_major
        ' es = 1 - (b/a)^2, the eccentricity squared. With a = b it is 0, a sphere, and qsfnz then
        ' uses its spherical branch.
        es = 1.0 - temp * temp
        e3 = Math.Pow(es, 0.5)


        sin_po = Math.Sin(lat1)
        cos_po = Math.Cos(lat1)
        con = sin_po
        ms1 = msfnz(e3, sin_po, cos_po)
        qs1 = qsfnz(e3, sin_po, cos_po)

        sin_po = Math.Sin(lat2)
        cos_po = Math.Cos(lat2)
        ms2 = msfnz(e3, sin_po, cos_po)
        qs2 = qsfnz(e3, sin_po, cos_po)
        sin_po = Math.Sin(lat0)
        cos_po = Math.Cos(lat0)
        qs0 = qsfnz(e3, sin_po, cos_po)

        If (Math.Abs(lat1 - lat2) > EPSLN) Then
            ns0 = ((ms1 * ms1) - (ms2 * ms2)) / (qs2 - qs1)
        Else
            ns0 = con
        End If
        c = ms1 * ms1 + ns0 * qs1
        ' Example on a sphere with lat1 = lat2 = lat0 = 45 degrees: ms1 = 0.7071, qs1 = qs0 =
        ' 1.4142 and ns0 = 0.7071, so c = 1.5 and rh = a*sqrt(0.5)/0.7071 = a.
        rh = r_major * (Math.Pow((c - ns0 * qs0), 0.5)) / ns0
        alberforint = 0
    End Function

    ' Albers Projection forward equation.
    '*****************************************************************************
    Private Function alberfor(ByVal lon As Double, ByVal lat As Double, _
                              ByRef x As Double, ByRef y As Double) As Int32
        'Purpose: forward equations for ALBERS EQUAL AREA
        'Calls: Globals, qsfnz
        Dim sin_phi, cos_phi As Double
        ' Forward Albers for longitude and latitude in radians, using the constants from
        ' alberforint. rh1 is the radius of the point's parallel and theta its angle on the cone
        ' from lon_center. Example: the origin (lon_center, lat0) has qs = qs0, so rh1 = rh and
        ' theta = 0, giving x = false_easting and y = false_northing.
        Dim qs, rh1, theta As Double

        sin_phi = Math.Sin(lat)
        cos_phi = Math.Cos(lat)
        qs = qsfnz(e3, sin_phi, cos_phi)
        rh1 = r_major * Math.Pow((c - ns0 * qs), 0.5) / ns0
        ' adjust_lon wraps the longitude difference into [-pi, pi] first, so a point 350 degrees
        ' east of the centre is treated as 10 degrees west.
        theta = ns0 * adjust_lon(lon - lon_center)
        x = rh1 * Math.Sin(theta) + false_easting
        y = rh - rh1 * Math.Cos(theta) + false_northing

        alberfor = OK
        Exit Function
    End Function

    ''' <summary>
    ''' Stores the sphere radius, the centre longitude in radians and the false offsets for sinfor
    ''' and sininv; always returns OK.
    ''' </summary>
    Private Function sinforint(ByVal earthradius As Double, ByVal lon0 As Double, _
                               ByVal false_east As Double, ByVal false_north As Double) As Int32
        radius = earthradius
        lon_center = lon0
        false_easting = false_east
        false_northing = false_north
        sinforint = OK
        Exit Function
    End Function

    ' Function to compute the x and y coordinates for the Sinusoidal projection. 
    '*****************************************************************************
    Private Function sinfor(ByVal lon As Double, ByVal lat As Double, _
                            ByRef x As Double, ByRef y As Double) As Int32
        ' x = R*(lon - lon_center)*cos(lat) + false_easting and y = R*lat + false_northing, with
        ' angles in radians. Example: with R = 6371007.181 m, one degree east of the centre on the
        ' equator is 0.0174533 * 6371007.181, an x of about 111195 m.
        Dim delta_lon As Double
        delta_lon = adjust_lon(lon - lon_center)
        x = radius * delta_lon * Math.Cos(lat) + false_easting
        y = radius * lat + false_northing
        sinfor = OK
        Exit Function
    End Function

    ''' <summary>
    ''' Stores the same values as sinforint.
    ''' </summary>
    Private Function sininvint(ByVal earthradius As Double, ByVal lon0 As Double, _
                               ByVal false_east As Double, ByVal false_north As Double) As Int32
        radius = earthradius
        lon_center = lon0
        false_easting = false_east
        false_northing = false_north
        sininvint = OK
        Exit Function
    End Function

    ' Function to compute the latitude and longitude values of x and y for
    ' the Sinusoidal projection.  
    '*****************************************************************************
    Private Function sininv(ByVal x As Double, ByVal y As Double, ByRef lon As Double, ByRef lat As Double) As Int32
        ' Inverts sinfor: lat = y/R, then lon = lon_center + x/(R*cos(lat)).
        Dim temp As Double

        x = x - false_easting
        y = y - false_northing

        lat = y / radius
        ' |y| beyond R*pi/2 lies off the map; a message box is shown and 164 returned, with lon
        ' left unchanged.
        If (Math.Abs(lat) > HALF_PI) Then
            MsgBox("Input data error while performing sunisoidal projection, latitude cannot be greater than 90")
            sininv = 164
            Exit Function
        End If

        temp = Math.Abs(lat) - HALF_PI
        ' At a pole cos(lat) is 0 and the division would have no finite result, so the longitude
        ' there is set to lon_center.
        If (Math.Abs(temp) > EPSLN) Then
            temp = lon_center + x / (radius * Math.Cos(lat))
            lon = adjust_lon(temp)
        Else
            lon = lon_center
        End If

        sininv = OK
    End Function

    ' THE MODULE DEFINED FUNCTIONS
    Private Sub for_proj(ByVal lon As Double, ByVal lat As Double, ByRef x As Double, ByRef y As Double, ByVal outsys As Int32)
        ' Converts degrees to radians and dispatches on the system code. Only 1 (Albers) and 21
        ' (Sinusoidal) compute x and y, and both rely on constants from an earlier for_init.
        Dim inputlon As Double = lon * D2R
        Dim inputlat As Double = lat * D2R

        Select Case outsys
            Case 1 '"Albers Conical Equal Area"
                alberfor(inputlon, inputlat, x, y)
            Case 21 '"Sinusoidal"
                sinfor(inputlon, inputlat, x, y)
            Case 0
            Case 22
            Case 23
            Case 24
            Case 25
            Case 26
            Case 27
            Case 28
            Case 29
            Case 30
            Case 31
        End Select

    End Sub

    Private Sub inv_proj(ByRef lon As Double, ByRef lat As Double, ByVal x As Double, ByVal y As Double, ByVal insys As Int32)
        'INPUTs
        'x
        'y
        'insys
        'outputs
        'lat
        'lon
        Select Case insys
            ' Only 1 and 21 run an inverse routine; the conversion after the Select applies to
            ' every code.
            Case 1 '"Albers Conical Equal Area"
                alberinv(x, y, lon, lat)

            Case 21 '"Sinusoidal"
                sininv(x, y, lon, lat)
            Case 0
            Case 22
            Case 23
            Case 24
            Case 25
            Case 26
            Case 27
            Case 28
            Case 29
            Case 30
            Case 31
        End Select
        ' Dividing by D2R turns the radian results of alberinv and sininv into degrees.
        lon = lon / D2R
        lat = lat / D2R
    End Sub

    ' Function to initialize the radius for the spheroid from the spheroid code
    ' or from the semimajor axis and the semiminor axis / inverse flattening.
    '**************************************************************************************************************
    Private Function sphdz(ByVal isph As Int32, ByRef parm() As Double, ByRef r_major As Double, _
                           ByRef r_minor As Double, ByRef radius As Double) As Int32
        'Input is the spheroid code
        'Purpose: This function initializes the radius for spheroid	
        'initialization, spheroid code, major, minor, or radius
        Dim jsph As Int32
        ' Fills r_major, r_minor and radius through its ByRef arguments, which for_init and
        ' inv_init bind to the class fields of the same names. A negative isph reads the caller's
        ' ellipsoid from parm(0) and parm(1); otherwise the axes come from the spheroid table.
        Dim r_maj, inv_f As Double
        If (isph < 0) Then
            r_maj = Math.Abs(parm(0))
            inv_f = Math.Abs(parm(1))
            If (r_maj > 0) Then
                ' parm(1) is read by size: above 1000 as the semi-minor axis in meters, above 1 as
                ' inverse flattening, above 0.05 as eccentricity squared (b = a*sqrt(1 - e^2)),
                ' above 0 as flattening. Example: a = 6378137 and parm(1) = 298.257223563 give b =
                ' 6378137 - 6378137/298.257223563, about 6356752.3 m.
                If (inv_f > 1000) Then
                    '/* radii given as args */
                    r_major = r_maj
                    r_minor = inv_f
                    radius = r_maj
                ElseIf (inv_f > 1) Then
                    r_major = r_maj
                    radius = r_maj
                    r_minor = r_maj - (r_maj / inv_f)
                ElseIf (inv_f > 0.05) Then
                    r_major = r_maj
                    radius = r_maj
                    r_minor = Math.Pow((1.0 - inv_f), 0.5) * r_maj
                ElseIf (inv_f > 0) Then	  '/* f, r_major given */
                    r_major = r_maj
                    radius = r_maj
                    r_minor = r_maj - (r_maj / (1.0 / inv_f))
                Else '/* only r_major given */
                    r_major = r_maj
                    radius = r_maj
                    r_minor = r_maj
                End If
            Else
                ' With no usable semi-major axis, a positive parm(1) falls back to spheroid 0 and
                ' anything else to the code-19 sphere of 6370997 m.
                If (inv_f > 0) Then '/* polar radius given, i.e. oblate? */
                    r_major = major(0)
                    radius = major(0)
                    r_minor = minor(0)
                Else '/* no radius given, default to sphere */
                    r_major = major(19)
                    radius = major(19)
                    r_minor = 6370997.0 'SPHERE_RADIUS
                End If
            End If
        Else ' ( not( isph < 0 )
            jsph = Math.Abs(isph)
            ' Codes above DATMCT (20) are reported and replaced by 0.
            If (jsph > DATMCT) Then
                p_error("Invalid spheroid selection", "INFORMATIONAL")
                p_error("Reset to 0", "INFORMATIONAL")

                isph = 1
                jsph = 0
            End If

            r_major = major(jsph)
            r_minor = minor(jsph)
            ' For table spheroids the radius is always the code-19 sphere, whatever isph is;
            ' for_init's Sinusoidal branch then replaces it with slot 0.
            radius = major(19) 'SPHERE_RADIUS
        End If

        sphdz = OK
    End Function

    '*****************************************************************************
    ' conversions between pixel positions and map coordinates
    '*****************************************************************************
    Public Shared Function xy2ll(ByVal xy As gisTypes.MapIntPoint, ByVal UL As gisTypes.MapPoint, ByVal xy_pix As gisTypes.MapPoint) As gisTypes.MapPoint
        ' Pixel to map coordinates at the pixel's upper-left corner, with y counting down from UL
        ' and x counting right. Example: UL (-20, 40), pixel size 0.5 and pixel (2, 3) give
        ' longitude -19 and latitude 38.5.
        xy2ll.Y = UL.Y - (xy.y * xy_pix.Y)
        xy2ll.X = UL.X + (xy.x * xy_pix.X)
    End Function

    Public Shared Function xy_ctr2ll(ByVal xy As gisTypes.MapIntPoint, ByVal UL As gisTypes.MapPoint, ByVal xy_pix As gisTypes.MapPoint) As gisTypes.MapPoint
        ' Adds a half-pixel offset to reach the pixel centre; pixel (2, 3) in the example above
        ' gives -18.75 and 38.25.
        xy_ctr2ll.Y = UL.Y - ((xy.y + 0.5) * xy_pix.Y)
        xy_ctr2ll.X = UL.X + ((xy.x + 0.5) * xy_pix.X)
    End Function

    Public Shared Function ll2xy(ByVal ll As gisTypes.MapPoint, ByVal UL As gisTypes.MapPoint, ByVal xy_pix As gisTypes.MapPoint) As gisTypes.MapIntPoint
        ' Map to pixel, inverting xy2ll. CType to Int32 rounds to the nearest whole number (ties
        ' to even), so longitude -18.6 on the example grid gives (-18.6 + 20)/0.5 = 2.8, column 3.
        ll2xy.y = CType(((UL.Y - ll.Y) / xy_pix.Y), Int32)
        ll2xy.x = CType(((ll.X - UL.X) / xy_pix.X), Int32)
    End Function

    Public Shared Sub xy2ll(ByVal x As Int32, ByVal y As Int32, ByVal ulxmap As Double, ByVal ulymap As Double, ByVal xdim As Double, ByVal ydim As Double, ByRef Longitude As Double, ByRef Latitude As Double)
        ' Same as the MapPoint form of xy2ll, with the grid passed as separate values.
        Latitude = ulymap - (y * ydim)
        Longitude = ulxmap + (x * xdim)
    End Sub

    Public Shared Sub xy_ctr2ll(ByVal x As Int32, ByVal y As Int32, ByVal ulxmap As Double, ByVal ulymap As Double, ByVal xdim As Double, ByVal ydim As Double, ByRef Longitude As Double, ByRef Latitude As Double)
        ' Same as the MapPoint form of xy_ctr2ll, with a half-pixel offset to the centre.
        Latitude = ulymap - ((y + 0.5) * ydim)
        Longitude = ulxmap + ((x + 0.5) * xdim)
    End Sub

    Public Shared Sub ll2xy(ByVal Longitude As Double, ByVal Latitude As Double, ByVal ulxmap As Double, ByVal ulymap As Double, ByVal xdim As Double, ByVal ydim As Double, ByRef x As Int32, ByRef y As Int32)
        ' Same rounding as the MapPoint form of ll2xy: CType rounds to the nearest whole number,
        ' ties to even.
        y = CType(((ulymap - Latitude) / ydim), Int32)
        x = CType(((Longitude - ulxmap) / xdim), Int32)
    End Sub

End Class
