' Stands in for GDAL's .NET bindings (OSGeo.GDAL/OGR/OSR): thin wrappers handing every call on to GDAL's C API in libgdal.so.32.
Namespace OSGeo

    ' P/Invoke declarations (signatures from GDAL 3.6's gdal.h, ogr_api.h, ogr_srs_api.h, cpl_*.h) and marshalling helpers.
    Friend Module Native
        ''' <summary>
        ''' The wrappers call libgdal.so.32 directly, and libdl.so.2 for the quiet handler, so they
        ''' load only where those shared objects exist. The OSGeo bindings go through their own
        ''' native wrapper libraries instead.
        ''' </summary>
        Const L As String = "libgdal.so.32"

        ' --- CPL ---
        <DllImport(L)> Function CPLGetLastErrorMsg() As IntPtr : End Function
        <DllImport(L)> Sub CPLPushErrorHandler(handler As IntPtr) : End Sub
        <DllImport(L)> Sub VSIFree(p As IntPtr) : End Sub
        ' only used to get the address of GDAL's own CPLQuietErrorHandler
        <DllImport("libdl.so.2")> Private Function dlopen(name As String, flags As Integer) As IntPtr : End Function
        <DllImport("libdl.so.2")> Private Function dlsym(h As IntPtr, name As String) As IntPtr : End Function

        ' --- GDAL raster ---
        <DllImport(L)> Sub GDALAllRegister() : End Sub
        <DllImport(L)> Function GDALOpen(path As String, access As Integer) As IntPtr : End Function
        <DllImport(L)> Function GDALSetMetadataItem(h As IntPtr, name As String, value As String, domain As String) As Integer : End Function
        <DllImport(L)> Function GDALGetMetadataItem(h As IntPtr, name As String, domain As String) As IntPtr : End Function
        <DllImport(L)> Function GDALGetDriverByName(name As String) As IntPtr : End Function
        <DllImport(L)> Function GDALCreate(drv As IntPtr, path As String, x As Integer, y As Integer, bands As Integer, dt As Integer, opts As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALDeleteDataset(drv As IntPtr, path As String) As Integer : End Function
        <DllImport(L)> Function GDALGetDriverShortName(drv As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALGetRasterXSize(ds As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterYSize(ds As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterCount(ds As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterBand(ds As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function GDALGetGeoTransform(ds As IntPtr, <[In], Out> gt As Double()) As Integer : End Function
        <DllImport(L)> Function GDALSetGeoTransform(ds As IntPtr, gt As Double()) As Integer : End Function
        <DllImport(L)> Function GDALGetProjectionRef(ds As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALSetProjection(ds As IntPtr, wkt As String) As Integer : End Function
        <DllImport(L)> Sub GDALFlushCache(ds As IntPtr) : End Sub
        <DllImport(L)> Function GDALGetDatasetDriver(ds As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALGetDescription(obj As IntPtr) As IntPtr : End Function
        <DllImport(L)> Sub GDALClose(ds As IntPtr) : End Sub
        <DllImport(L)> Function GDALGetRasterDataType(b As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterNoDataValue(b As IntPtr, ByRef ok As Integer) As Double : End Function
        <DllImport(L)> Function GDALSetRasterNoDataValue(b As IntPtr, v As Double) As Integer : End Function
        <DllImport(L)> Function GDALGetRasterMinimum(b As IntPtr, ByRef ok As Integer) As Double : End Function
        <DllImport(L)> Function GDALGetRasterMaximum(b As IntPtr, ByRef ok As Integer) As Double : End Function
        <DllImport(L)> Function GDALComputeRasterMinMax(b As IntPtr, approxOk As Integer, <[In], Out> minMax As Double()) As Integer : End Function
        <DllImport(L)> Function GDALGetMetadata(obj As IntPtr, domain As String) As IntPtr : End Function
        <DllImport(L)> Function GDALRasterIO(b As IntPtr, rw As Integer, xOff As Integer, yOff As Integer, xSize As Integer, ySize As Integer, buf As IntPtr, bufX As Integer, bufY As Integer, dt As Integer, pixelSpace As Integer, lineSpace As Integer) As Integer : End Function
        <DllImport(L)> Function GDALFlushRasterCache(b As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALGetBandDataset(b As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALGetMaskBand(b As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function GDALPolygonize(b As IntPtr, mask As IntPtr, lyr As IntPtr, field As Integer, opts As IntPtr, progress As IntPtr, progressData As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALFPolygonize(b As IntPtr, mask As IntPtr, lyr As IntPtr, field As Integer, opts As IntPtr, progress As IntPtr, progressData As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALContourGenerate(b As IntPtr, interval As Double, base As Double, nFixed As Integer, fixedLevels As IntPtr, useNoData As Integer, noData As Double, lyr As IntPtr, idField As Integer, elevField As Integer, progress As IntPtr, progressData As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALDEMProcessingOptionsNew(argv As IntPtr, forBinary As IntPtr) As IntPtr : End Function
        <DllImport(L)> Sub GDALDEMProcessingOptionsFree(opts As IntPtr) : End Sub
        <DllImport(L)> Function GDALDEMProcessing(dest As String, src As IntPtr, processing As String, colorFile As String, opts As IntPtr, ByRef usageError As Integer) As IntPtr : End Function
        <DllImport(L)> Function GDALRasterizeGeometries(ds As IntPtr, nBands As Integer, bands As Integer(), nGeoms As Integer, geoms As IntPtr(), transformer As IntPtr, transformArg As IntPtr, burn As Double(), opts As IntPtr, progress As IntPtr, progressArg As IntPtr) As Integer : End Function
        <DllImport(L)> Function GDALRasterizeLayers(ds As IntPtr, nBands As Integer, bandList As Integer(), nLayers As Integer, layers As IntPtr(), transformer As IntPtr, transformArg As IntPtr, burnValues As Double(), opts As IntPtr, progress As IntPtr, progressData As IntPtr) As Integer : End Function

        ' --- OGR data sources, layers, features ---
        <DllImport(L)> Sub OGRRegisterAll() : End Sub
        <DllImport(L)> Function OGROpen(path As String, update As Integer, drvOut As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGRGetDriverByName(name As String) As IntPtr : End Function
        <DllImport(L)> Function OGR_Dr_CreateDataSource(drv As IntPtr, path As String, opts As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_Dr_DeleteDataSource(drv As IntPtr, path As String) As Integer : End Function
        <DllImport(L)> Function OGR_Dr_GetName(drv As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_DS_GetLayerCount(ds As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_DS_GetLayer(ds As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_DS_CreateLayer(ds As IntPtr, name As String, srs As IntPtr, t As Integer, opts As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_DS_GetName(ds As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_DS_SyncToDisk(ds As IntPtr) As Integer : End Function
        <DllImport(L)> Sub OGR_DS_Destroy(ds As IntPtr) : End Sub
        <DllImport(L)> Function OGR_L_GetFeatureCount(l As IntPtr, force As Integer) As Long : End Function
        <DllImport(L)> Sub OGR_L_ResetReading(l As IntPtr) : End Sub
        <DllImport(L)> Function OGR_L_GetNextFeature(l As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetLayerDefn(l As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetSpatialRef(l As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetGeomType(l As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_L_GetName(l As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_L_GetExtent(l As IntPtr, <[In], Out> env As Double(), force As Integer) As Integer : End Function
        <DllImport(L)> Function OGR_L_CreateField(l As IntPtr, fld As IntPtr, approxOk As Integer) As Integer : End Function
        <DllImport(L)> Function OGR_L_CreateFeature(l As IntPtr, f As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_L_SetFeature(l As IntPtr, f As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_L_SyncToDisk(l As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_F_Create(defn As IntPtr) As IntPtr : End Function
        <DllImport(L)> Sub OGR_F_Destroy(f As IntPtr) : End Sub
        <DllImport(L)> Function OGR_F_Clone(f As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_F_SetFrom(f As IntPtr, src As IntPtr, forgiving As Integer) As Integer : End Function
        <DllImport(L)> Function OGR_F_GetGeometryRef(f As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_F_SetGeometry(f As IntPtr, g As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_F_GetFID(f As IntPtr) As Long : End Function
        <DllImport(L)> Function OGR_F_GetFieldCount(f As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_F_GetFieldIndex(f As IntPtr, name As String) As Integer : End Function
        <DllImport(L)> Function OGR_F_IsFieldSet(f As IntPtr, i As Integer) As Integer : End Function
        <DllImport(L)> Function OGR_F_GetFieldAsDouble(f As IntPtr, i As Integer) As Double : End Function
        <DllImport(L)> Function OGR_F_GetFieldAsInteger(f As IntPtr, i As Integer) As Integer : End Function
        <DllImport(L)> Function OGR_F_GetFieldAsString(f As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Sub OGR_F_SetFieldDouble(f As IntPtr, i As Integer, v As Double) : End Sub
        <DllImport(L)> Sub OGR_F_SetFieldInteger(f As IntPtr, i As Integer, v As Integer) : End Sub
        <DllImport(L)> Sub OGR_F_SetFieldInteger64(f As IntPtr, i As Integer, v As Long) : End Sub
        <DllImport(L)> Sub OGR_F_SetFieldString(f As IntPtr, i As Integer, v As String) : End Sub
        <DllImport(L)> Function OGR_FD_GetFieldCount(fd As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_FD_GetFieldDefn(fd As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_FD_GetFieldIndex(fd As IntPtr, name As String) As Integer : End Function
        <DllImport(L)> Function OGR_FD_GetGeomType(fd As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_FD_GetName(fd As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_Fld_Create(name As String, t As Integer) As IntPtr : End Function
        <DllImport(L)> Sub OGR_Fld_Destroy(fld As IntPtr) : End Sub
        <DllImport(L)> Function OGR_Fld_GetNameRef(fld As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_Fld_GetType(fld As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_Fld_GetWidth(fld As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_Fld_GetPrecision(fld As IntPtr) As Integer : End Function
        <DllImport(L)> Sub OGR_Fld_SetWidth(fld As IntPtr, n As Integer) : End Sub
        <DllImport(L)> Sub OGR_Fld_SetPrecision(fld As IntPtr, n As Integer) : End Sub

        ' --- OGR geometry ---
        <DllImport(L)> Function OGR_G_CreateGeometry(t As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_CreateFromWkt(ByRef wkt As IntPtr, srs As IntPtr, ByRef g As IntPtr) As Integer : End Function
        <DllImport(L)> Sub OGR_G_DestroyGeometry(g As IntPtr) : End Sub
        <DllImport(L)> Sub OGR_G_AddPoint(g As IntPtr, x As Double, y As Double, z As Double) : End Sub
        <DllImport(L)> Sub OGR_G_AddPoint_2D(g As IntPtr, x As Double, y As Double) : End Sub
        <DllImport(L)> Sub OGR_G_SetPoint(g As IntPtr, i As Integer, x As Double, y As Double, z As Double) : End Sub
        <DllImport(L)> Sub OGR_G_SetPoint_2D(g As IntPtr, i As Integer, x As Double, y As Double) : End Sub
        <DllImport(L)> Function OGR_G_GetPointCount(g As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_GetX(g As IntPtr, i As Integer) As Double : End Function
        <DllImport(L)> Function OGR_G_GetY(g As IntPtr, i As Integer) As Double : End Function
        <DllImport(L)> Function OGR_G_GetZ(g As IntPtr, i As Integer) As Double : End Function
        <DllImport(L)> Function OGR_G_AddGeometry(g As IntPtr, other As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_GetGeometryCount(g As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_GetGeometryRef(g As IntPtr, i As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_GetGeometryType(g As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_GetCoordinateDimension(g As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Clone(g As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_Contains(a As IntPtr, b As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Intersects(a As IntPtr, b As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Within(a As IntPtr, b As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Touches(a As IntPtr, b As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Equals(a As IntPtr, b As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Intersection(a As IntPtr, b As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_Union(a As IntPtr, b As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_Difference(a As IntPtr, b As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_Buffer(g As IntPtr, dist As Double, quadSegs As Integer) As IntPtr : End Function
        <DllImport(L)> Function OGR_G_Centroid(g As IntPtr, pointOut As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Area(g As IntPtr) As Double : End Function
        <DllImport(L)> Function OGR_G_Length(g As IntPtr) As Double : End Function
        <DllImport(L)> Function OGR_G_Distance(a As IntPtr, b As IntPtr) As Double : End Function
        <DllImport(L)> Function OGR_G_IsEmpty(g As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_IsValid(g As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_Transform(g As IntPtr, ct As IntPtr) As Integer : End Function
        <DllImport(L)> Function OGR_G_ExportToWkt(g As IntPtr, ByRef wkt As IntPtr) As Integer : End Function
        <DllImport(L)> Sub OGR_G_GetEnvelope(g As IntPtr, <[In], Out> env As Double()) : End Sub

        ' --- OSR ---
        <DllImport(L)> Function OSRNewSpatialReference(wkt As String) As IntPtr : End Function
        <DllImport(L)> Sub OSRSetAxisMappingStrategy(srs As IntPtr, strategy As Integer) : End Sub
        <DllImport(L)> Function OSRImportFromEPSG(srs As IntPtr, code As Integer) As Integer : End Function
        <DllImport(L)> Function OSRImportFromProj4(srs As IntPtr, proj4 As String) As Integer : End Function
        <DllImport(L)> Function OSRExportToWkt(srs As IntPtr, ByRef wkt As IntPtr) As Integer : End Function
        <DllImport(L)> Function OSRIsGeographic(srs As IntPtr) As Integer : End Function
        <DllImport(L)> Function OSRIsSame(a As IntPtr, b As IntPtr) As Integer : End Function
        <DllImport(L)> Function OSRMorphFromESRI(srs As IntPtr) As Integer : End Function
        <DllImport(L)> Function OSRClone(srs As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OSRGetLinearUnits(srs As IntPtr, ByRef name As IntPtr) As Double : End Function
        <DllImport(L)> Function OSRValidate(srs As IntPtr) As Integer : End Function
        <DllImport(L)> Sub OSRRelease(srs As IntPtr) : End Sub
        <DllImport(L)> Function OCTNewCoordinateTransformation(src As IntPtr, dst As IntPtr) As IntPtr : End Function
        <DllImport(L)> Function OCTTransform(ct As IntPtr, n As Integer, <[In], Out> x As Double(), <[In], Out> y As Double(), <[In], Out> z As Double()) As Integer : End Function
        <DllImport(L)> Sub OCTDestroyCoordinateTransformation(ct As IntPtr) : End Sub

        ' --- helpers ---
        Private quietDone As Boolean

        ' Pushes GDAL's CPLQuietErrorHandler once (on the calling thread, as CPLPushErrorHandler does).
        Sub PushQuietHandlerOnce()
            If quietDone Then Return
            quietDone = True
            Try
                Dim p = dlsym(dlopen("libgdal.so.32", 2), "CPLQuietErrorHandler")
                If p <> IntPtr.Zero Then CPLPushErrorHandler(p)
            Catch ex As Exception ' no libdl: keep GDAL's default error printing
            End Try
        End Sub

        Function PtrToStr(p As IntPtr) As String
            If p = IntPtr.Zero Then Return Nothing
            Return Marshal.PtrToStringAnsi(p)
        End Function

        ' Reads a string GDAL allocated for us, then frees it (CPLFree = VSIFree).
        Function TakeStr(p As IntPtr) As String
            If p = IntPtr.Zero Then Return Nothing
            Dim s = Marshal.PtrToStringAnsi(p)
            VSIFree(p)
            Return s
        End Function

        ' String() -> NULL-terminated char**; free with FreeCsl.
        Function ToCsl(items As String()) As IntPtr
            If items Is Nothing Then Return IntPtr.Zero
            Dim list As New List(Of String)
            For Each s In items
                If s IsNot Nothing Then list.Add(s)
            Next
            Dim p = Marshal.AllocHGlobal((list.Count + 1) * IntPtr.Size)
            For i = 0 To list.Count - 1
                Marshal.WriteIntPtr(p, i * IntPtr.Size, Marshal.StringToHGlobalAnsi(list(i)))
            Next
            Marshal.WriteIntPtr(p, list.Count * IntPtr.Size, IntPtr.Zero)
            Return p
        End Function

        Sub FreeCsl(p As IntPtr)
            If p = IntPtr.Zero Then Return
            Dim i = 0
            Do
                Dim s = Marshal.ReadIntPtr(p, i * IntPtr.Size)
                If s = IntPtr.Zero Then Exit Do
                Marshal.FreeHGlobal(s)
                i += 1
            Loop
            Marshal.FreeHGlobal(p)
        End Sub

        ' CSL char** (not owned by us) -> String(); empty array when null.
        Function FromCsl(p As IntPtr) As String()
            Dim list As New List(Of String)
            If p <> IntPtr.Zero Then
                Dim i = 0
                Do
                    Dim s = Marshal.ReadIntPtr(p, i * IntPtr.Size)
                    If s = IntPtr.Zero Then Exit Do
                    list.Add(Marshal.PtrToStringAnsi(s))
                    i += 1
                Loop
            End If
            Return list.ToArray()
        End Function

        Function LastError() As String
            Return PtrToStr(CPLGetLastErrorMsg())
        End Function
    End Module
End Namespace

Namespace OSGeo.GDAL

    Public Enum Access
        GA_ReadOnly = 0
        GA_Update = 1
    End Enum

    ''' <summary>
    ''' The enum stops at GDT_Float64. The bindings' DataType also names the complex types from 8
    ''' upward. A band of such a type still yields its number through Band.DataType, but as an
    ''' unnamed enum value.
    ''' </summary>
    Public Enum DataType
        GDT_Unknown = 0
        GDT_Byte = 1
        GDT_UInt16 = 2
        GDT_Int16 = 3
        GDT_UInt32 = 4
        GDT_Int32 = 5
        GDT_Float32 = 6
        GDT_Float64 = 7
    End Enum

    Public NotInheritable Class Gdal
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Besides registering the drivers, the stub pushes GDAL's CPLQuietErrorHandler the first
        ''' time either AllRegister or Ogr.RegisterAll is called. GDAL's warnings and errors are
        ''' then not printed on that thread, though LastError still reads them. The bindings'
        ''' AllRegister only registers drivers and leaves the error handler as it was.
        ''' </summary>
        Public Shared Sub AllRegister()
            GDALAllRegister()
            PushQuietHandlerOnce()
        End Sub

        Public Shared Function Open(path As String, access As Access) As Dataset
            Dim h = GDALOpen(path, access)
            Return If(h = IntPtr.Zero, Nothing, New Dataset(h))
        End Function

        Public Shared Function GetDriverByName(name As String) As Driver
            Dim h = GDALGetDriverByName(name)
            Return If(h = IntPtr.Zero, Nothing, New Driver(h))
        End Function

        Public Shared Function GetLastErrorMsg() As String
            Return LastError()
        End Function

        ' GDALPolygonize: polygons of connected cells of one (integer) value into outLayer's field iPixValField.
        Public Shared Function Polygonize(srcBand As Band, maskBand As Band, outLayer As OGR.Layer, iPixValField As Integer, options As String()) As Integer
            Dim opts = ToCsl(options)
            Try
                ' Progress callback and callback data always go to GDAL as null, so no progress is
                ' reported. The bindings' Polygonize takes a progress delegate and its data as two
                ' further arguments.
                Return GDALPolygonize(srcBand.Handle, If(maskBand Is Nothing, IntPtr.Zero, maskBand.Handle), outLayer.Handle, iPixValField, opts, IntPtr.Zero, IntPtr.Zero)
            Finally
                FreeCsl(opts)
            End Try
        End Function

        ' GDALFPolygonize: as Polygonize, for floating point values.
        Public Shared Function FPolygonize(srcBand As Band, maskBand As Band, outLayer As OGR.Layer, iPixValField As Integer, options As String()) As Integer
            Dim opts = ToCsl(options)
            Try
                ' As in Polygonize, there is no progress delegate here, which the bindings'
                ' FPolygonize accepts.
                Return GDALFPolygonize(srcBand.Handle, If(maskBand Is Nothing, IntPtr.Zero, maskBand.Handle), outLayer.Handle, iPixValField, opts, IntPtr.Zero, IntPtr.Zero)
            Finally
                FreeCsl(opts)
            End Try
        End Function

        ' GDALContourGenerate: contour lines every interval from base into outLayer (ID and elevation fields).
        Public Shared Function ContourGenerate(srcBand As Band, interval As Double, base As Double, useNoData As Integer, noData As Double, outLayer As OGR.Layer, idField As Integer, elevField As Integer) As Integer
            ' Fixed levels are always zero and null, and progress is always null, so only regular
            ' intervals from base can be drawn. The bindings' ContourGenerate takes a fixed level
            ' count and array and a progress delegate.
            Return GDALContourGenerate(srcBand.Handle, interval, base, 0, IntPtr.Zero, useNoData, noData, outLayer.Handle, idField, elevField, IntPtr.Zero, IntPtr.Zero)
        End Function

        ' GDALDEMProcessing (slope, aspect, hillshade ...) of src into a new dataset at dest, with gdaldem's options.
        Public Shared Function DEMProcessing(dest As String, src As Dataset, processing As String, options As String()) As Dataset
            Dim argv = ToCsl(options)
            Dim opts = GDALDEMProcessingOptionsNew(argv, IntPtr.Zero)
            FreeCsl(argv)
            Try
                Dim usageError As Integer
                ' The colour file is always passed as null, so processings that need one, such as
                ' color-relief, cannot be run through this stub. The usage-error flag GDAL returns
                ' is dropped, and the options come as a plain string array. The bindings'
                ' DEMProcessing takes a colour file name, a GDALDEMProcessingOptions object and a
                ' progress delegate.
                Dim h = GDALDEMProcessing(dest, src.Handle, processing, Nothing, opts, usageError)
                Return If(h = IntPtr.Zero, Nothing, New Dataset(h))
            Finally
                GDALDEMProcessingOptionsFree(opts)
            End Try
        End Function

        ' Burns each geometry with its value into band iBand of a georeferenced dataset.
        Public Shared Function RasterizeGeometries(ds As Dataset, iBand As Integer, geoms As OGR.Geometry(), burnValues As Double(), options As String()) As Integer
            Dim hGeoms(geoms.Length - 1) As IntPtr
            For i = 0 To geoms.Length - 1
                hGeoms(i) = geoms(i).Handle
            Next
            Dim opts = ToCsl(options)
            Try
                Return GDALRasterizeGeometries(ds.Handle, 1, New Integer() {iBand}, geoms.Length, hGeoms, IntPtr.Zero, IntPtr.Zero, burnValues, opts, IntPtr.Zero, IntPtr.Zero)
            Finally
                FreeCsl(opts)
            End Try
        End Function

        ' Burns the layer's geometries into the listed bands (no transformer, no progress).
        Public Shared Function RasterizeLayer(ds As Dataset, bands As Integer, bandList As Integer(), layer As OGR.Layer, burnValues As Double(), options As String()) As Integer
            Dim opts = ToCsl(options)
            Try
                Return GDALRasterizeLayers(ds.Handle, bands, bandList, 1, {layer.Handle}, IntPtr.Zero, IntPtr.Zero, burnValues, opts, IntPtr.Zero, IntPtr.Zero)
            Finally
                FreeCsl(opts)
            End Try
        End Function
    End Class

    Public Class Driver
        Friend Handle As IntPtr

        Friend Sub New(h As IntPtr)
            Handle = h
        End Sub

        Public ReadOnly Property ShortName As String
            Get
                Return PtrToStr(GDALGetDriverShortName(Handle))
            End Get
        End Property

        Public Function Create(path As String, xSize As Integer, ySize As Integer, bands As Integer, dataType As DataType, options As String()) As Dataset
            Dim opts = ToCsl(options)
            Try
                Dim h = GDALCreate(Handle, path, xSize, ySize, bands, dataType, opts)
                Return If(h = IntPtr.Zero, Nothing, New Dataset(h))
            Finally
                FreeCsl(opts)
            End Try
        End Function

        Public Function Delete(path As String) As Integer
            Return GDALDeleteDataset(Handle, path)
        End Function
    End Class

    ''' <summary>
    ''' The bindings' SWIG proxy classes also release their native object from a finalizer. This
    ''' wrapper, like every disposable wrapper in this stub, releases only in Dispose. A Dataset
    ''' that is never disposed is never closed, so its cached writes are not flushed by closing.
    ''' </summary>
    Public Class Dataset
        Implements IDisposable
        Friend Handle As IntPtr

        Friend Sub New(h As IntPtr)
            Handle = h
        End Sub

        Public ReadOnly Property RasterXSize As Integer
            Get
                Return GDALGetRasterXSize(Handle)
            End Get
        End Property

        Public ReadOnly Property RasterYSize As Integer
            Get
                Return GDALGetRasterYSize(Handle)
            End Get
        End Property

        Public ReadOnly Property RasterCount As Integer
            Get
                Return GDALGetRasterCount(Handle)
            End Get
        End Property

        Public Function GetRasterBand(i As Integer) As Band
            Dim h = GDALGetRasterBand(Handle, i)
            Return If(h = IntPtr.Zero, Nothing, New Band(h))
        End Function

        Public Sub GetGeoTransform(argout As Double())
            If argout.Length < 6 Then Throw New ArgumentException("A geotransform has six coefficients.")
            GDALGetGeoTransform(Handle, argout)
        End Sub

        Public Function SetGeoTransform(argin As Double()) As Integer
            Return GDALSetGeoTransform(Handle, argin)
        End Function

        Public Function SetMetadataItem(name As String, value As String, domain As String) As Integer
            Return GDALSetMetadataItem(Handle, name, value, domain)
        End Function

        Public Function GetMetadataItem(name As String, domain As String) As String
            Return PtrToStr(GDALGetMetadataItem(Handle, name, domain))
        End Function

        Public Function GetProjectionRef() As String
            Return PtrToStr(GDALGetProjectionRef(Handle))
        End Function

        Public Function SetProjection(wkt As String) As Integer
            Return GDALSetProjection(Handle, wkt)
        End Function

        Public Sub FlushCache()
            GDALFlushCache(Handle)
        End Sub

        Public Function GetDriver() As Driver
            Dim h = GDALGetDatasetDriver(Handle)
            Return If(h = IntPtr.Zero, Nothing, New Driver(h))
        End Function

        Public Function GetDescription() As String
            Return PtrToStr(GDALGetDescription(Handle))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Handle <> IntPtr.Zero Then GDALClose(Handle)
            Handle = IntPtr.Zero
        End Sub
    End Class

    Public Class Band
        Friend Handle As IntPtr
        Private Const GF_Read As Integer = 0, GF_Write As Integer = 1

        Friend Sub New(h As IntPtr)
            Handle = h
        End Sub

        Public ReadOnly Property DataType As DataType
            Get
                Return CType(GDALGetRasterDataType(Handle), DataType)
            End Get
        End Property

        Public Sub GetNoDataValue(ByRef val As Double, ByRef hasval As Integer)
            val = GDALGetRasterNoDataValue(Handle, hasval)
        End Sub

        Public Function SetNoDataValue(d As Double) As Integer
            Return GDALSetRasterNoDataValue(Handle, d)
        End Function

        Public Sub GetMinimum(ByRef val As Double, ByRef hasval As Integer)
            val = GDALGetRasterMinimum(Handle, hasval)
        End Sub

        Public Sub GetMaximum(ByRef val As Double, ByRef hasval As Integer)
            val = GDALGetRasterMaximum(Handle, hasval)
        End Sub

        Public Sub ComputeRasterMinMax(argout As Double(), approxOk As Integer)
            GDALComputeRasterMinMax(Handle, approxOk, argout)
        End Sub

        Public Function GetMetadata(domain As String) As String()
            Return FromCsl(GDALGetMetadata(Handle, domain))
        End Function

        Public Sub FlushCache()
            GDALFlushRasterCache(Handle)
        End Sub

        ' The dataset that owns the band (not owned by the wrapper: do not dispose it).
        Public Function GetDataset() As Dataset
            Dim h = GDALGetBandDataset(Handle)
            Return If(h = IntPtr.Zero, Nothing, New Dataset(h))
        End Function

        Public Function GetMaskBand() As Band
            Dim h = GDALGetMaskBand(Handle)
            Return If(h = IntPtr.Zero, Nothing, New Band(h))
        End Function

        ' GDALRasterIO on a pinned managed buffer.
        Private Function IO(rw As Integer, xOff As Integer, yOff As Integer, xSize As Integer, ySize As Integer, buffer As Array, bufXSize As Integer, bufYSize As Integer, dt As DataType, pixelSpace As Integer, lineSpace As Integer) As Integer
            ' GDAL fills the buffer blindly: one that is too small would corrupt the managed heap.
            If pixelSpace = 0 AndAlso lineSpace = 0 AndAlso buffer.Length < CLng(bufXSize) * bufYSize Then
                Throw New ArgumentException("The buffer holds fewer than " & bufXSize & " x " & bufYSize & " values.")
            End If
            Dim pin = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Try
                Return GDALRasterIO(Handle, rw, xOff, yOff, xSize, ySize, pin.AddrOfPinnedObject(), bufXSize, bufYSize, dt, pixelSpace, lineSpace)
            Finally
                pin.Free()
            End Try
        End Function

        ''' <summary>
        ''' Only Double and Single buffers can be read and only Double buffers written. The bindings
        ''' offer ReadRaster and WriteRaster overloads for byte, short, int, float and double arrays
        ''' and for IntPtr.
        ''' </summary>
        Public Function ReadRaster(xOff As Integer, yOff As Integer, xSize As Integer, ySize As Integer, buffer As Double(), bufXSize As Integer, bufYSize As Integer, pixelSpace As Integer, lineSpace As Integer) As Integer
            Return IO(GF_Read, xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Float64, pixelSpace, lineSpace)
        End Function

        Public Function ReadRaster(xOff As Integer, yOff As Integer, xSize As Integer, ySize As Integer, buffer As Single(), bufXSize As Integer, bufYSize As Integer, pixelSpace As Integer, lineSpace As Integer) As Integer
            Return IO(GF_Read, xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Float32, pixelSpace, lineSpace)
        End Function

        Public Function WriteRaster(xOff As Integer, yOff As Integer, xSize As Integer, ySize As Integer, buffer As Double(), bufXSize As Integer, bufYSize As Integer, pixelSpace As Integer, lineSpace As Integer) As Integer
            Return IO(GF_Write, xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Float64, pixelSpace, lineSpace)
        End Function

    End Class
End Namespace

Namespace OSGeo.OGR

    ''' <summary>
    ''' Only the simple types and their 2.5D forms are named. The bindings' enum also names curve,
    ''' surface and measured types, which here come back from GetGeomType as unnamed numbers.
    ''' </summary>
    Public Enum wkbGeometryType As Integer
        wkbUnknown = 0
        wkbPoint = 1
        wkbLineString = 2
        wkbPolygon = 3
        wkbMultiPoint = 4
        wkbMultiLineString = 5
        wkbMultiPolygon = 6
        wkbGeometryCollection = 7
        wkbNone = 100
        wkbLinearRing = 101
        ' 0x80000000 | type, as a signed 32-bit value
        wkbPoint25D = -2147483647
        wkbLineString25D = -2147483646
        wkbPolygon25D = -2147483645
        wkbMultiPoint25D = -2147483644
        wkbMultiLineString25D = -2147483643
        wkbMultiPolygon25D = -2147483642
    End Enum

    Public Enum FieldType
        OFTInteger = 0
        OFTIntegerList = 1
        OFTReal = 2
        OFTRealList = 3
        OFTString = 4
        OFTStringList = 5
        OFTWideString = 6
        OFTWideStringList = 7
        OFTBinary = 8
        OFTDate = 9
        OFTTime = 10
        OFTDateTime = 11
        OFTInteger64 = 12
        OFTInteger64List = 13
    End Enum

    Public NotInheritable Class Ogr
        Private Sub New()
        End Sub

        ''' <summary>
        ''' As with Gdal.AllRegister, this also silences GDAL's error printing through
        ''' CPLQuietErrorHandler, which the bindings' RegisterAll does not do.
        ''' </summary>
        Public Shared Sub RegisterAll()
            OGRRegisterAll()
            PushQuietHandlerOnce()
        End Sub

        Public Shared Function Open(path As String, update As Integer) As DataSource
            Dim h = OGROpen(path, update, IntPtr.Zero)
            Return If(h = IntPtr.Zero, Nothing, New DataSource(h))
        End Function

        Public Shared Function GetDriverByName(name As String) As Driver
            Dim h = OGRGetDriverByName(name)
            Return If(h = IntPtr.Zero, Nothing, New Driver(h))
        End Function

        ' Nothing when the WKT cannot be parsed.
        Public Shared Function CreateGeometryFromWkt(ByRef wkt As String, srs As OSR.SpatialReference) As Geometry
            Dim buf = Marshal.StringToHGlobalAnsi(wkt)
            Dim cursor = buf ' GDAL advances the char* it is given
            Dim g As IntPtr
            Try
                Dim err = OGR_G_CreateFromWkt(cursor, If(srs Is Nothing, IntPtr.Zero, srs.Handle), g)
                If err <> 0 OrElse g = IntPtr.Zero Then Return Nothing
                Return New Geometry(g, True)
            Finally
                Marshal.FreeHGlobal(buf)
            End Try
        End Function
    End Class

    Public Class Driver
        Friend Handle As IntPtr

        Friend Sub New(h As IntPtr)
            Handle = h
        End Sub

        Public Function CreateDataSource(path As String, options As String()) As DataSource
            Dim opts = ToCsl(options)
            Try
                Dim h = OGR_Dr_CreateDataSource(Handle, path, opts)
                Return If(h = IntPtr.Zero, Nothing, New DataSource(h))
            Finally
                FreeCsl(opts)
            End Try
        End Function

        Public Function DeleteDataSource(path As String) As Integer
            Return OGR_Dr_DeleteDataSource(Handle, path)
        End Function

        Public Function GetName() As String
            Return PtrToStr(OGR_Dr_GetName(Handle))
        End Function
    End Class

    Public Class DataSource
        Implements IDisposable
        Friend Handle As IntPtr

        Friend Sub New(h As IntPtr)
            Handle = h
        End Sub

        Public Function GetLayerCount() As Integer
            Return OGR_DS_GetLayerCount(Handle)
        End Function

        Public Function GetLayerByIndex(i As Integer) As Layer
            Return Layer.Wrap(OGR_DS_GetLayer(Handle, i))
        End Function

        Public Function CreateLayer(name As String, srs As OSR.SpatialReference, geomType As wkbGeometryType, options As String()) As Layer
            Dim opts = ToCsl(options)
            Try
                Return Layer.Wrap(OGR_DS_CreateLayer(Handle, name, If(srs Is Nothing, IntPtr.Zero, srs.Handle), geomType, opts))
            Finally
                FreeCsl(opts)
            End Try
        End Function

        Public Function GetName() As String
            Return PtrToStr(OGR_DS_GetName(Handle))
        End Function

        Public Function SyncToDisk() As Integer
            Return OGR_DS_SyncToDisk(Handle)
        End Function

        ''' <summary>
        ''' Destroying the data source also destroys every layer it holds. This stub's Layer.Dispose
        ''' frees nothing, so layer handles taken from it must not be used after this.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Handle <> IntPtr.Zero Then OGR_DS_Destroy(Handle)
            Handle = IntPtr.Zero
        End Sub
    End Class

    Public Class Layer
        Implements IDisposable
        Friend Handle As IntPtr

        Friend Sub New(h As IntPtr)
            Handle = h
        End Sub

        Friend Shared Function Wrap(h As IntPtr) As Layer
            Return If(h = IntPtr.Zero, Nothing, New Layer(h))
        End Function

        Public Function GetFeatureCount(force As Integer) As Long
            Return OGR_L_GetFeatureCount(Handle, force)
        End Function

        Public Sub ResetReading()
            OGR_L_ResetReading(Handle)
        End Sub

        Public Function GetNextFeature() As Feature
            Return Feature.Wrap(OGR_L_GetNextFeature(Handle))
        End Function

        Public Function GetLayerDefn() As FeatureDefn
            Dim h = OGR_L_GetLayerDefn(Handle)
            Return If(h = IntPtr.Zero, Nothing, New FeatureDefn(h))
        End Function

        Public Function GetSpatialRef() As OSR.SpatialReference
            Return OSR.SpatialReference.CloneOf(OGR_L_GetSpatialRef(Handle))
        End Function

        Public Function GetGeomType() As wkbGeometryType
            Return CType(OGR_L_GetGeomType(Handle), wkbGeometryType)
        End Function

        Public Function GetName() As String
            Return PtrToStr(OGR_L_GetName(Handle))
        End Function

        Public Function GetExtent(extent As Envelope, force As Integer) As Integer
            Dim e(3) As Double
            Dim err = OGR_L_GetExtent(Handle, e, force)
            extent.SetFrom(e)
            Return err
        End Function

        Public Function CreateField(fd As FieldDefn, approxOk As Integer) As Integer
            Return OGR_L_CreateField(Handle, fd.Handle, approxOk)
        End Function

        Public Function CreateFeature(f As Feature) As Integer
            Return OGR_L_CreateFeature(Handle, f.Handle)
        End Function

        Public Function SetFeature(f As Feature) As Integer
            Return OGR_L_SetFeature(Handle, f.Handle)
        End Function

        Public Function SyncToDisk() As Integer
            Return OGR_L_SyncToDisk(Handle)
        End Function

        ' A layer belongs to its data source: nothing to free.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Envelope
        Public MinX, MaxX, MinY, MaxY As Double

        ' e = OGREnvelope as doubles: MinX, MaxX, MinY, MaxY
        Friend Sub SetFrom(e As Double())
            MinX = e(0) : MaxX = e(1) : MinY = e(2) : MaxY = e(3)
        End Sub
    End Class

    ''' <summary>
    ''' Features from GetNextFeature and Clone are wrapped as owned. Without a finalizer here, each
    ''' one must be disposed, or its GDAL memory stays allocated.
    ''' </summary>
    Public Class Feature
        Implements IDisposable
        Friend Handle As IntPtr
        Private owned As Boolean

        Public Sub New(defn As FeatureDefn)
            Handle = OGR_F_Create(defn.Handle)
            owned = True
        End Sub

        Friend Sub New(h As IntPtr, owns As Boolean)
            Handle = h
            owned = owns
        End Sub

        Friend Shared Function Wrap(h As IntPtr) As Feature
            Return If(h = IntPtr.Zero, Nothing, New Feature(h, True))
        End Function

        Private Function Index(name As String) As Integer
            Dim i = OGR_F_GetFieldIndex(Handle, name)
            If i < 0 Then Throw New ArgumentException("No such field: " & name)
            Return i
        End Function

        Public Function GetGeometryRef() As Geometry
            Dim g = OGR_F_GetGeometryRef(Handle)
            Return If(g = IntPtr.Zero, Nothing, New Geometry(g, False))
        End Function

        Public Function SetGeometry(g As Geometry) As Integer
            Return OGR_F_SetGeometry(Handle, If(g Is Nothing, IntPtr.Zero, g.Handle))
        End Function

        Public Function GetFID() As Long
            Return OGR_F_GetFID(Handle)
        End Function

        Public Function GetFieldCount() As Integer
            Return OGR_F_GetFieldCount(Handle)
        End Function

        Public Function GetFieldIndex(name As String) As Integer
            Return OGR_F_GetFieldIndex(Handle, name)
        End Function

        Public Function IsFieldSet(i As Integer) As Boolean
            Return OGR_F_IsFieldSet(Handle, i) <> 0
        End Function

        Public Function GetFieldAsDouble(i As Integer) As Double
            Return OGR_F_GetFieldAsDouble(Handle, i)
        End Function

        Public Function GetFieldAsDouble(name As String) As Double
            Return OGR_F_GetFieldAsDouble(Handle, Index(name))
        End Function

        Public Function GetFieldAsInteger(i As Integer) As Integer
            Return OGR_F_GetFieldAsInteger(Handle, i)
        End Function

        Public Function GetFieldAsInteger(name As String) As Integer
            Return OGR_F_GetFieldAsInteger(Handle, Index(name))
        End Function

        Public Function GetFieldAsString(i As Integer) As String
            Return PtrToStr(OGR_F_GetFieldAsString(Handle, i))
        End Function

        Public Function GetFieldAsString(name As String) As String
            Return PtrToStr(OGR_F_GetFieldAsString(Handle, Index(name)))
        End Function

        Public Sub SetField(i As Integer, v As Double)
            OGR_F_SetFieldDouble(Handle, i, v)
        End Sub

        Public Sub SetField(i As Integer, v As Integer)
            OGR_F_SetFieldInteger(Handle, i, v)
        End Sub

        Public Sub SetField(i As Integer, v As Long)
            OGR_F_SetFieldInteger64(Handle, i, v)
        End Sub

        Public Sub SetField(i As Integer, v As String)
            OGR_F_SetFieldString(Handle, i, v)
        End Sub

        Public Sub SetField(name As String, v As Double)
            OGR_F_SetFieldDouble(Handle, Index(name), v)
        End Sub

        Public Sub SetField(name As String, v As Integer)
            OGR_F_SetFieldInteger(Handle, Index(name), v)
        End Sub

        Public Sub SetField(name As String, v As Long)
            OGR_F_SetFieldInteger64(Handle, Index(name), v)
        End Sub

        Public Sub SetField(name As String, v As String)
            OGR_F_SetFieldString(Handle, Index(name), v)
        End Sub

        Public Function Clone() As Feature
            Return Wrap(OGR_F_Clone(Handle))
        End Function

        Public Function SetFrom(src As Feature, forgiving As Integer) As Integer
            Return OGR_F_SetFrom(Handle, src.Handle, forgiving)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If owned AndAlso Handle <> IntPtr.Zero Then
                OGR_F_Destroy(Handle)
                Handle = IntPtr.Zero
            End If
        End Sub
    End Class

    Public Class FeatureDefn
        Friend Handle As IntPtr

        Friend Sub New(h As IntPtr)
            Handle = h
        End Sub

        Public Function GetFieldCount() As Integer
            Return OGR_FD_GetFieldCount(Handle)
        End Function

        Public Function GetFieldDefn(i As Integer) As FieldDefn
            Dim h = OGR_FD_GetFieldDefn(Handle, i)
            Return If(h = IntPtr.Zero, Nothing, New FieldDefn(h, False))
        End Function

        Public Function GetFieldIndex(name As String) As Integer
            Return OGR_FD_GetFieldIndex(Handle, name)
        End Function

        Public Function GetGeomType() As wkbGeometryType
            Return CType(OGR_FD_GetGeomType(Handle), wkbGeometryType)
        End Function

        Public Function GetName() As String
            Return PtrToStr(OGR_FD_GetName(Handle))
        End Function
    End Class

    Public Class FieldDefn
        Implements IDisposable
        Friend Handle As IntPtr
        Private owned As Boolean

        Public Sub New(name As String, type As FieldType)
            Handle = OGR_Fld_Create(name, type)
            owned = True
        End Sub

        Friend Sub New(h As IntPtr, owns As Boolean)
            Handle = h
            owned = owns
        End Sub

        Public Function GetName() As String
            Return PtrToStr(OGR_Fld_GetNameRef(Handle))
        End Function

        Public Function GetFieldType() As FieldType
            Return CType(OGR_Fld_GetType(Handle), FieldType)
        End Function

        Public Function GetWidth() As Integer
            Return OGR_Fld_GetWidth(Handle)
        End Function

        Public Function GetPrecision() As Integer
            Return OGR_Fld_GetPrecision(Handle)
        End Function

        Public Sub SetWidth(n As Integer)
            OGR_Fld_SetWidth(Handle, n)
        End Sub

        Public Sub SetPrecision(n As Integer)
            OGR_Fld_SetPrecision(Handle, n)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If owned AndAlso Handle <> IntPtr.Zero Then
                OGR_Fld_Destroy(Handle)
                Handle = IntPtr.Zero
            End If
        End Sub
    End Class

    Public Class Geometry
        Implements IDisposable
        Friend Handle As IntPtr
        Friend Owned As Boolean

        Public Sub New(type As wkbGeometryType)
            Handle = OGR_G_CreateGeometry(type)
            Owned = True
        End Sub

        Friend Sub New(h As IntPtr, owns As Boolean)
            Handle = h
            Owned = owns
        End Sub

        ' Wraps a geometry GDAL created for us (Nothing when null).
        Private Shared Function Result(h As IntPtr) As Geometry
            Return If(h = IntPtr.Zero, Nothing, New Geometry(h, True))
        End Function

        Private Shared Function H(g As Geometry) As IntPtr
            Return If(g Is Nothing, IntPtr.Zero, g.Handle)
        End Function

        Public Shared Function CreateFromWkt(wkt As String) As Geometry
            Return Ogr.CreateGeometryFromWkt(wkt, Nothing)
        End Function

        Public Sub AddPoint(x As Double, y As Double, z As Double)
            OGR_G_AddPoint(Handle, x, y, z)
        End Sub

        Public Sub AddPoint_2D(x As Double, y As Double)
            OGR_G_AddPoint_2D(Handle, x, y)
        End Sub

        Public Sub SetPoint(i As Integer, x As Double, y As Double, z As Double)
            OGR_G_SetPoint(Handle, i, x, y, z)
        End Sub

        Public Sub SetPoint_2D(i As Integer, x As Double, y As Double)
            OGR_G_SetPoint_2D(Handle, i, x, y)
        End Sub

        Public Function GetPointCount() As Integer
            Return OGR_G_GetPointCount(Handle)
        End Function

        Public Function GetX(i As Integer) As Double
            Return OGR_G_GetX(Handle, i)
        End Function

        Public Function GetY(i As Integer) As Double
            Return OGR_G_GetY(Handle, i)
        End Function

        Public Function GetZ(i As Integer) As Double
            Return OGR_G_GetZ(Handle, i)
        End Function

        Public Function AddGeometry(g As Geometry) As Integer
            Return OGR_G_AddGeometry(Handle, H(g))
        End Function

        Public Function GetGeometryCount() As Integer
            Return OGR_G_GetGeometryCount(Handle)
        End Function

        Public Function GetGeometryRef(i As Integer) As Geometry
            Dim g = OGR_G_GetGeometryRef(Handle, i)
            Return If(g = IntPtr.Zero, Nothing, New Geometry(g, False))
        End Function

        Public Function GetGeometryType() As wkbGeometryType
            Return CType(OGR_G_GetGeometryType(Handle), wkbGeometryType)
        End Function

        Public Function GetCoordinateDimension() As Integer
            Return OGR_G_GetCoordinateDimension(Handle)
        End Function

        Public Function Clone() As Geometry
            Return Result(OGR_G_Clone(Handle))
        End Function

        Public Function Contains(g As Geometry) As Boolean
            Return OGR_G_Contains(Handle, H(g)) <> 0
        End Function

        Public Function Intersects(g As Geometry) As Boolean
            Return OGR_G_Intersects(Handle, H(g)) <> 0
        End Function

        Public Function Within(g As Geometry) As Boolean
            Return OGR_G_Within(Handle, H(g)) <> 0
        End Function

        Public Function Touches(g As Geometry) As Boolean
            Return OGR_G_Touches(Handle, H(g)) <> 0
        End Function

        Public Overloads Function Equals(g As Geometry) As Boolean
            Return OGR_G_Equals(Handle, H(g)) <> 0
        End Function

        Public Function Intersection(g As Geometry) As Geometry
            Return Result(OGR_G_Intersection(Handle, H(g)))
        End Function

        Public Function Union(g As Geometry) As Geometry
            Return Result(OGR_G_Union(Handle, H(g)))
        End Function

        Public Function Difference(g As Geometry) As Geometry
            Return Result(OGR_G_Difference(Handle, H(g)))
        End Function

        Public Function Buffer(dist As Double, quadSegs As Integer) As Geometry
            Return Result(OGR_G_Buffer(Handle, dist, quadSegs))
        End Function

        Public Function Centroid() As Geometry
            Dim pt = OGR_G_CreateGeometry(wkbGeometryType.wkbPoint)
            If OGR_G_Centroid(Handle, pt) <> 0 Then
                OGR_G_DestroyGeometry(pt)
                Return Nothing
            End If
            Return Result(pt)
        End Function

        Public Function Area() As Double
            Return OGR_G_Area(Handle)
        End Function

        Public Function Length() As Double
            Return OGR_G_Length(Handle)
        End Function

        Public Function Distance(g As Geometry) As Double
            Return OGR_G_Distance(Handle, H(g))
        End Function

        Public Function IsEmpty() As Boolean
            Return OGR_G_IsEmpty(Handle) <> 0
        End Function

        Public Function IsValid() As Boolean
            Return OGR_G_IsValid(Handle) <> 0
        End Function

        Public Function Transform(ct As OSR.CoordinateTransformation) As Integer
            Return OGR_G_Transform(Handle, If(ct Is Nothing, IntPtr.Zero, ct.Handle))
        End Function

        Public Function ExportToWkt(ByRef argout As String) As Integer
            Dim p As IntPtr
            Dim err = OGR_G_ExportToWkt(Handle, p)
            argout = TakeStr(p)
            Return err
        End Function

        Public Sub GetEnvelope(env As Envelope)
            Dim e(3) As Double
            OGR_G_GetEnvelope(Handle, e)
            env.SetFrom(e)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Owned AndAlso Handle <> IntPtr.Zero Then
                OGR_G_DestroyGeometry(Handle)
                Handle = IntPtr.Zero
            End If
        End Sub
    End Class
End Namespace

Namespace OSGeo.OSR

    Public Class SpatialReference
        Implements IDisposable
        Friend Handle As IntPtr
        Private Const OAMS_TRADITIONAL_GIS_ORDER As Integer = 0

        ''' <summary>
        ''' Every SpatialReference this stub builds is switched to traditional GIS axis order, X as
        ''' easting or longitude. That includes the clones that Layer.GetSpatialRef and Clone return
        ''' through the private constructor. Since GDAL 3 the bindings leave a new reference in
        ''' authority-compliant order, where for example EPSG:4326 takes latitude first, until
        ''' SetAxisMappingStrategy is called.
        ''' </summary>
        Public Sub New(wkt As String)
            Handle = OSRNewSpatialReference(If(wkt, ""))
            If Handle = IntPtr.Zero Then Throw New ApplicationException("OSRNewSpatialReference failed: " & LastError())
            GisOrder()
        End Sub

        Private Sub New(h As IntPtr, dummy As Boolean)
            Handle = h
            GisOrder()
        End Sub

        ' Keep X = easting/longitude; re-applied after imports.
        Private Sub GisOrder()
            OSRSetAxisMappingStrategy(Handle, OAMS_TRADITIONAL_GIS_ORDER)
        End Sub

        ''' <summary>
        ''' Re-applies GIS order after every ImportFromEPSG and ImportFromProj4. A caller that set
        ''' another axis mapping strategy would see it reset by the next import, which does not
        ''' happen with the bindings.
        ''' </summary>
        Private Function Imported(err As Integer) As Integer
            GisOrder()
            Return err
        End Function

        ' Clone of an SRS handle we do not own (Nothing when null).
        Friend Shared Function CloneOf(h As IntPtr) As SpatialReference
            If h = IntPtr.Zero Then Return Nothing
            Dim c = OSRClone(h)
            Return If(c = IntPtr.Zero, Nothing, New SpatialReference(c, True))
        End Function

        Public Function ImportFromEPSG(code As Integer) As Integer
            Return Imported(OSRImportFromEPSG(Handle, code))
        End Function

        Public Function ImportFromProj4(s As String) As Integer
            Return Imported(OSRImportFromProj4(Handle, s))
        End Function

        Public Function ExportToWkt(ByRef argout As String) As Integer
            Dim p As IntPtr
            Dim err = OSRExportToWkt(Handle, p)
            argout = TakeStr(p)
            Return err
        End Function

        Public Function IsGeographic() As Integer
            Return OSRIsGeographic(Handle)
        End Function

        Public Function IsSame(other As SpatialReference) As Integer
            Return OSRIsSame(Handle, other.Handle)
        End Function

        Public Function MorphFromESRI() As Integer
            Return OSRMorphFromESRI(Handle)
        End Function

        Public Function Clone() As SpatialReference
            Return CloneOf(Handle)
        End Function

        Public Function GetLinearUnits() As Double
            Dim name As IntPtr
            Return OSRGetLinearUnits(Handle, name)
        End Function

        Public Function Validate() As Integer
            Return OSRValidate(Handle)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Handle <> IntPtr.Zero Then OSRRelease(Handle)
            Handle = IntPtr.Zero
        End Sub
    End Class

    Public Class CoordinateTransformation
        Implements IDisposable
        Friend Handle As IntPtr

        ''' <summary>
        ''' Both references carry the forced GIS order from this stub's constructors. Points given
        ''' to and returned by this transformation are therefore X/longitude first, even for
        ''' geographic systems whose authority order is latitude first.
        ''' </summary>
        Public Sub New(src As SpatialReference, dst As SpatialReference)
            Handle = OCTNewCoordinateTransformation(src.Handle, dst.Handle)
            If Handle = IntPtr.Zero Then Throw New ApplicationException(LastError())
        End Sub

        ' argout = {x, y, z}, transformed in place.
        Public Sub TransformPoint(argout As Double())
            Dim x = {argout(0)}, y = {argout(1)}
            Dim z = {If(argout.Length > 2, argout(2), 0.0)}
            If OCTTransform(Handle, 1, x, y, z) = 0 Then Throw New ApplicationException("Transformation failed: " & LastError())
            argout(0) = x(0) : argout(1) = y(0)
            If argout.Length > 2 Then argout(2) = z(0)
        End Sub

        Public Sub TransformPoint(argout As Double(), x As Double, y As Double, z As Double)
            argout(0) = x : argout(1) = y : argout(2) = z
            TransformPoint(argout)
        End Sub

        ' In place; z may be Nothing. Points GDAL cannot transform come back as HUGE_VAL.
        Public Sub TransformPoints(count As Integer, x As Double(), y As Double(), z As Double())
            OCTTransform(Handle, count, x, y, z)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Handle <> IntPtr.Zero Then OCTDestroyCoordinateTransformation(Handle)
            Handle = IntPtr.Zero
        End Sub
    End Class
End Namespace
