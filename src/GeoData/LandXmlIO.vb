Namespace GeoData
    ''' <summary>
    ''' Reads and writes a TIN as a LandXML 1.2 Surface: Pnts (P id = "northing easting elevation")
    ''' and Faces (F = three point ids), with the spatial reference as CoordinateSystem ogcWktCode.
    ''' </summary>
    Friend Module LandXmlIO
        ''' <summary>
        ''' The number of faces (F elements) in the LandXML file; 0 when it cannot be read.
        ''' </summary>
        Friend Function Count(ByVal sPath As String) As Integer
            ' Any failure to load the file, whether it is missing or not well-formed XML, is
            ' caught and gives 0. The count covers every F element in the document, including
            ' faces marked invisible and faces of other surfaces, so it can be higher than the
            ' number of faces LoadLandXMLFeature keeps.
            Try
                Dim doc As New Xml.XmlDocument()
                doc.Load(sPath)
                Return doc.GetElementsByTagName("F").Count
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Reads the first Surface's points and faces (faces marked i="1", invisible, are left out)
        ''' into a TIN saved at sOutTinName; with bLimited only the first AppConstants._limitCount
        ''' faces. Nothing when the file holds no face or the TIN is not written.
        ''' </summary>
        Friend Function LoadLandXMLFeature(ByVal sInLandXML As String, ByVal sOutTinName As String, ByVal bLimited As Boolean) As GridSettings
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim doc As New Xml.XmlDocument()
            ' There is no Try here, so a missing or malformed file throws to the caller instead of
            ' returning Nothing.
            doc.Load(sInLandXML)
            Dim tin As New GridSettings()
            Dim cs As Xml.XmlNodeList = doc.GetElementsByTagName("CoordinateSystem")
            ' The spatial reference is set only when a CoordinateSystem element carries
            ' ogcWktCode; otherwise the TIN keeps its defaults. LandXMLFile writes the element
            ' only for a non-empty Wkt, so a TIN without one round-trips.
            If cs.Count > 0 AndAlso cs(0).Attributes("ogcWktCode") IsNot Nothing Then
                tin.Wkt = cs(0).Attributes("ogcWktCode").Value
                tin.SpatialReference = New OSGeo.OSR.SpatialReference(tin.Wkt)
            End If
            ' Indexing an empty node list gives Nothing, so without any Surface the whole document
            ' is searched for points and faces.
            Dim surface As Xml.XmlElement = If(CType(doc.GetElementsByTagName("Surface")(0), Xml.XmlElement), doc.DocumentElement)
            ' Maps each P id to the zero-based position of its sample; a repeated id points to the
            ' later sample, though both stay in Samples.
            Dim ids As New Dictionary(Of String, Integer)
            For Each p As Xml.XmlNode In surface.GetElementsByTagName("P")
                Dim v As String() = p.InnerText.Split(New Char() {" "c, CChar(vbTab), CChar(vbLf), CChar(vbCr)}, StringSplitOptions.RemoveEmptyEntries)
                ids(p.Attributes("id").Value) = tin.Samples.Count
                ' The text is northing, easting, elevation, so X takes v(1) and Y takes v(0):
                ' "4500.5 1200.25 33.1" gives X=1200.25, Y=4500.5, elevation 33.1. Fewer than
                ' three values or a non-number throws.
                tin.Samples.Add(New Point(Double.Parse(v(1), inv), Double.Parse(v(0), inv), Single.Parse(v(2), inv), 0))
            Next
            For Each f As Xml.XmlNode In surface.GetElementsByTagName("F")
                ' Indices.Count \ 3 is the number of faces already kept, so with a limit of 100
                ' the loop stops once 100 faces are stored.
                If bLimited AndAlso tin.Indices.Count \ 3 >= AppConstants._limitCount Then Exit For
                If f.Attributes("i") IsNot Nothing AndAlso f.Attributes("i").Value = "1" Then Continue For
                ' A face id that no P declared throws KeyNotFoundException; the code assumes
                ' exactly three ids per face.
                For Each sId As String In f.InnerText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    tin.Indices.Add(ids(sId))
                Next
                ' t is the face just appended; a negative signed area swaps its first and third
                ' index, (a,b,c) becoming (c,b,a), so all stored faces share one winding.
                Dim t As Integer = tin.Indices.Count \ 3 - 1
                If TinOperations.SignedArea(tin, t) < 0 Then tin.Indices.Reverse(3 * t, 3)
            Next
            ' Bounds are computed only after every sample is in.
            tin.UpdateBounds()
            If tin.Indices.Count = 0 OrElse Not tin.Save(sOutTinName) Then Return Nothing
            Return tin
        End Function

        ''' <summary>
        ''' Writes the TIN as a LandXML file at sOutLandXML that LoadLandXMLFeature reads back.
        ''' Returns 0 when written, 1 otherwise.
        ''' </summary>
        Friend Function LandXMLFile(ByVal tin As GridSettings, ByVal sOutLandXML As String) As Integer
            Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Try
                Using w As Xml.XmlWriter = Xml.XmlWriter.Create(sOutLandXML, New Xml.XmlWriterSettings() With {.Indent = True})
                    Dim ns As String = "http://www.landxml.org/schema/LandXML-1.2"
                    w.WriteStartElement("LandXML", ns)
                    w.WriteAttributeString("version", "1.2")
                    ' The date and time attributes come from the local clock at write time.
                    w.WriteAttributeString("date", Date.Today.ToString("yyyy-MM-dd", inv))
                    w.WriteAttributeString("time", Date.Now.ToString("HH:mm:ss", inv))
                    w.WriteStartElement("Units", ns)
                    w.WriteStartElement("Metric", ns)
                    w.WriteAttributeString("linearUnit", "meter")
                    w.WriteAttributeString("areaUnit", "squareMeter")
                    w.WriteAttributeString("volumeUnit", "cubicMeter")
                    w.WriteEndElement()
                    w.WriteEndElement()
                    If Not String.IsNullOrEmpty(tin.Wkt) Then
                        w.WriteStartElement("CoordinateSystem", ns)
                        w.WriteAttributeString("ogcWktCode", tin.Wkt)
                        w.WriteEndElement()
                    End If
                    w.WriteStartElement("Surfaces", ns)
                    w.WriteStartElement("Surface", ns)
                    w.WriteAttributeString("name", IO.Path.GetFileNameWithoutExtension(sOutLandXML))
                    w.WriteStartElement("Definition", ns)
                    w.WriteAttributeString("surfType", "TIN")
                    w.WriteStartElement("Pnts", ns)
                    ' Ids are written one-based and Y before X, matching the northing-easting
                    ' order LoadLandXMLFeature reads; "R" formatting keeps the values exact on
                    ' reload.
                    For i As Integer = 0 To tin.Samples.Count - 1
                        w.WriteStartElement("P", ns)
                        w.WriteAttributeString("id", (i + 1).ToString())
                        w.WriteString(tin.Samples(i).Y.ToString("R", inv) & " " & tin.Samples(i).X.ToString("R", inv) & " " & tin.Samples(i).Elevation.ToString("R", inv))
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                    w.WriteStartElement("Faces", ns)
                    ' Stepping by 3 up to Count - 3 writes only complete triples, again as
                    ' one-based ids.
                    For t As Integer = 0 To tin.Indices.Count - 3 Step 3
                        w.WriteElementString("F", ns, (tin.Indices(t) + 1) & " " & (tin.Indices(t + 1) + 1) & " " & (tin.Indices(t + 2) + 1))
                    Next
                    ' WriteEndDocument closes every element still open: Faces, Definition,
                    ' Surface, Surfaces and LandXML.
                    w.WriteEndDocument()
                End Using
                Return 0
            Catch ex As Exception
                ' Any exception while creating or writing the file ends here as 1.
                Return 1
            End Try
        End Function
    End Module
End Namespace
