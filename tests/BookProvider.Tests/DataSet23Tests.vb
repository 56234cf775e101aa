''' <summary>
''' Exercises the typed DataSet23 with xUnit facts and theories: adding rows to its four tables,
''' finding rows by their generated keys, the typed change events, null and length checks, and the
''' key constraints. Several tests build a populated set with Filled, push it through an XML file,
''' XmlSerializer, BinaryFormatter or Copy, and pass both sides to AssertSameRows. That helper
''' checks that each of the four typed table properties is the very table found in Tables by name
''' and holds the same row values. A copy whose properties still point at other tables therefore
''' fails.
''' </summary>
Public Class DataSet23Tests

    ''' <summary>
    ''' Puts exactly one row in each of the four tables. AssertSameRows checks "Ana" and "portero"
    ''' directly, so changing those values here breaks the round-trip tests.
    ''' </summary>
    Private Shared Function Filled() As DataSet23
        Dim data As New DataSet23()
        data.T_Alumnos.AddT_AlumnosRow("2026", "Ana", "RNE-1", "Media", "1", "A", "secretaria", "2026-03-01")
        data.T_Inventario.AddT_InventarioRow("2026", "Algebra", "Baldor", "Cultural", "30", "Matematica", "MAT-01", "Media", "1", "A", "bibliotecaria", "2026-02-20")
        data.T_Prestamos.AddT_PrestamosRow("2026", "Ana", "RNE-1", "Media", "1", "A", "MAT-01", "Algebra", "Baldor", "Cultural", "Matematica", "bibliotecaria", "2026-03-10")
        data.T_Entregas.AddT_EntregasRow("2026", "Ana", "Media", "1", "A", "RNE-1", "MAT-01", "Algebra", "Baldor", "Cultural", "Matematica", "portero", "2026-11-30")
        Return data
    End Function

    ' The typed properties of actual are bound to its tables and hold expected's rows.
    Private Shared Sub AssertSameRows(expected As DataSet23, actual As DataSet23)
        Dim expectedTables As DataTable() = {expected.T_Alumnos, expected.T_Inventario, expected.T_Prestamos, expected.T_Entregas}
        Dim actualTables As DataTable() = {actual.T_Alumnos, actual.T_Inventario, actual.T_Prestamos, actual.T_Entregas}
        For t = 0 To expectedTables.Length - 1
            ' The two arrays list the tables in the same order, so index t pairs them. Assert.Same
            ' requires the typed property and the table looked up by name to be one object, not
            ' merely equal.
            Assert.Same(actual.Tables(expectedTables(t).TableName), actualTables(t))
            Assert.Equal(expectedTables(t).Rows.Count, actualTables(t).Rows.Count)
            For r = 0 To expectedTables(t).Rows.Count - 1
                ' ItemArray includes the generated key columns, so the numbers assigned when
                ' Filled added the rows must come back unchanged.
                Assert.Equal(expectedTables(t).Rows(r).ItemArray, actualTables(t).Rows(r).ItemArray)
            Next
        Next
        Assert.Equal("Ana", actual.T_Alumnos(0).Nombre_del_Alumno)
        Assert.Equal("portero", actual.T_Entregas(0).Recibido_por)
    End Sub

    <Fact>
    Public Sub Students_are_numbered_from_zero_found_by_number_and_removed()
        Dim data As New DataSet23()
        Dim ana = data.T_Alumnos.AddT_AlumnosRow("2026", "Ana", "RNE-1", "Media", "1", "A", "secretaria", "2026-03-01")
        Dim luis = data.T_Alumnos.AddT_AlumnosRow("2027", "Luis", "RNE-2", "Tecnica", "2", "B", "director", "2026-03-02")

        ' Keys start at 0 and rise by one for each added row. A key with no row, such as 2 here,
        ' makes FindByNo_Registro return Nothing rather than throw.
        Assert.Equal(0, ana.No_Registro)
        Assert.Equal(1, luis.No_Registro)
        Assert.Same(ana, data.T_Alumnos.FindByNo_Registro(0))
        Dim found = data.T_Alumnos.FindByNo_Registro(1)
        Assert.Equal({"2027", "Luis", "RNE-2", "Tecnica", "2", "B", "director", "2026-03-02"},
                     {found.Anio_Electivo, found.Nombre_del_Alumno, found.RNE_del_Alumno, found.Modalidad, found.Curso, found.Seccion, found.Registrado_por, found.Fecha_de_Registro})
        Assert.Null(data.T_Alumnos.FindByNo_Registro(2))

        data.T_Alumnos.RemoveT_AlumnosRow(ana)
        Assert.Null(data.T_Alumnos.FindByNo_Registro(0))
        Assert.Equal(1, data.T_Alumnos.Count)
    End Sub

    <Fact>
    Public Sub Book_keeps_each_value_in_its_own_column()
        Dim data As New DataSet23()
        Dim book = data.T_Inventario.AddT_InventarioRow("2026", "Algebra", "Baldor", "Cultural", "30", "Matematica", "MAT-01", "Media", "1", "A", "bibliotecaria", "2026-02-20")

        Dim found = data.T_Inventario.FindByNo_Registro(book.No_Registro)
        Assert.Same(book, found)
        Assert.Equal({"2026", "Algebra", "Baldor", "Cultural", "30", "Matematica", "MAT-01", "Media", "1", "A", "bibliotecaria", "2026-02-20"},
                     {found.Anio_Electivo, found.Nombre_del_Libro, found.Nombre_del_Autor, found.Editorial, found.Cantidad, found.Materia, found.Codigo_del_Libro, found.Modalidad, found.Curso, found.Seccion, found.Registrado_por, found.Fecha_de_Registro})
    End Sub

    <Fact>
    Public Sub Loan_is_recorded_and_found_by_number()
        Dim data As New DataSet23()
        Dim loan = data.T_Prestamos.AddT_PrestamosRow("2026", "Ana", "RNE-1", "Media", "1", "A", "MAT-01", "Algebra", "Baldor", "Cultural", "Matematica", "bibliotecaria", "2026-03-10")

        Dim found = data.T_Prestamos.FindByNo_Prestamo(loan.No_Prestamo)
        Assert.Same(loan, found)
        Assert.Equal({"2026", "Ana", "RNE-1", "Media", "1", "A", "MAT-01", "Algebra", "Baldor", "Cultural", "Matematica", "bibliotecaria", "2026-03-10"},
                     {found.Anio_Electivo, found.Nombre_del_Alumno, found.RNE_del_Alumno, found.Modalidad, found.Curso, found.Seccion, found.Codigo_del_Libro, found.Nombre_del_Libro, found.Nombre_del_Autor, found.Editorial, found.Materia, found.Entregado_por, found.Fecha_de_Prestamo})
    End Sub

    <Fact>
    Public Sub Return_is_recorded_and_found_by_number()
        Dim data As New DataSet23()
        Dim given = data.T_Entregas.AddT_EntregasRow("2026", "Ana", "Media", "1", "A", "RNE-1", "MAT-01", "Algebra", "Baldor", "Cultural", "Matematica", "portero", "2026-11-30")

        Dim found = data.T_Entregas.FindByNo_Entrega(given.No_Entrega)
        Assert.Same(given, found)
        Assert.Equal({"2026", "Ana", "Media", "1", "A", "RNE-1", "MAT-01", "Algebra", "Baldor", "Cultural", "Matematica", "portero", "2026-11-30"},
                     {found.Anio_Electivo, found.Nombre_del_Alumno, found.Modalidad, found.Curso, found.Seccion, found.RNE_del_Alumno, found.Codigo_del_Libro, found.Nombre_del_Libro, found.Nombre_del_Autor, found.Editorial, found.Materia, found.Recibido_por, found.Fecha_de_Entrega})
    End Sub

    <Fact>
    Public Sub Change_events_carry_the_typed_row_and_action()
        Dim data As New DataSet23()
        Dim seen As New List(Of String)
        AddHandler data.T_Prestamos.T_PrestamosRowChanged, Sub(sender, e) seen.Add($"Changed {e.Action} {e.Row.Codigo_del_Libro}")
        AddHandler data.T_Prestamos.T_PrestamosRowDeleting, Sub(sender, e) seen.Add($"Deleting {e.Action} {e.Row.No_Prestamo}")
        ' Only RowState is read here, because the current values of a row in the Deleted state
        ' can't be read. The No_Prestamo is therefore captured in the Deleting handler instead.
        AddHandler data.T_Prestamos.T_PrestamosRowDeleted, Sub(sender, e) seen.Add($"Deleted {e.Action} {e.Row.RowState}")

        Dim loan = data.T_Prestamos.AddT_PrestamosRow("2026", "Ana", "RNE-1", "Media", "1", "A", "MAT-01", "Algebra", "Baldor", "Cultural", "Matematica", "bibliotecaria", "2026-03-10")
        ' AcceptChanges moves the row from Added to Unchanged and raises Changed with Commit.
        ' Without it, Delete would detach the added row outright, and the last entry would read
        ' Detached instead of Deleted. The 0 in the Deleting entry is the first generated
        ' No_Prestamo.
        data.AcceptChanges()
        loan.Delete()

        Assert.Equal({"Changed Add MAT-01", "Changed Commit MAT-01", "Deleting Delete 0", "Deleted Delete Deleted"}, seen)
    End Sub

    <Fact>
    Public Sub Xml_file_with_schema_reads_back_into_the_typed_tables()
        Dim data = Filled()
        ' A Guid file name keeps concurrent runs apart. The Finally block removes the file even
        ' when an assertion fails.
        Dim xmlPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Try
            data.WriteXml(xmlPath, XmlWriteMode.WriteSchema)
            Dim loaded As New DataSet23()
            loaded.ReadXml(xmlPath)
            AssertSameRows(data, loaded)
        Finally
            File.Delete(xmlPath)
        End Try
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub XmlSerializer_round_trips_the_dataset(mode As SchemaSerializationMode)
        Dim data = Filled()
        ' With ExcludeSchema the serialized form leaves the schema out, so the deserialized
        ' DataSet23 must rebuild its tables from its own typed definition. Both modes must yield
        ' the same rows.
        data.SchemaSerializationMode = mode
        Dim serializer As New XmlSerializer(GetType(DataSet23))
        Dim text As New StringWriter()
        serializer.Serialize(text, data)

        Dim back = Assert.IsType(Of DataSet23)(serializer.Deserialize(New StringReader(text.ToString())))
        AssertSameRows(data, back)
    End Sub

    <Fact>
    Public Sub Typed_schema_is_added_to_a_schema_set_once()
        Dim schemas As New XmlSchemaSet()
        DataSet23.GetTypedDataSetSchema(schemas)
        ' The second call on the same set is expected to add no duplicate, leaving Count at 1.
        DataSet23.GetTypedDataSetSchema(schemas)
        Assert.Equal(1, schemas.Count)
    End Sub

    <Theory>
    <InlineData(SchemaSerializationMode.IncludeSchema)>
    <InlineData(SchemaSerializationMode.ExcludeSchema)>
    Public Sub BinaryFormatter_round_trips_the_dataset(mode As SchemaSerializationMode)
        Dim data = Filled()
        data.SchemaSerializationMode = mode
        Dim formatter As New BinaryFormatter()
        Dim stream As New MemoryStream()
        formatter.Serialize(stream, data)
        ' Serialize leaves the stream at its end, so it must be rewound before Deserialize reads
        ' it.
        stream.Position = 0

        Dim back = Assert.IsType(Of DataSet23)(formatter.Deserialize(stream))
        AssertSameRows(data, back)
    End Sub

    <Fact>
    Public Sub Copy_and_clone_stay_typed_and_bound()
        Dim data = Filled()
        ' Copy brings both schema and rows, so it passes the full comparison. Clone below brings
        ' only the schema, so the clone starts empty, yet its typed properties must still point at
        ' its own tables and accept new rows.
        AssertSameRows(data, Assert.IsType(Of DataSet23)(data.Copy()))

        Dim clone = Assert.IsType(Of DataSet23)(data.Clone())
        Assert.Same(clone.Tables("T_Alumnos"), clone.T_Alumnos)
        Assert.Equal(0, clone.T_Alumnos.Count)
        Assert.Equal("Luis", clone.T_Alumnos.AddT_AlumnosRow("2027", "Luis", "RNE-2", "Tecnica", "2", "B", "director", "2026-03-02").Nombre_del_Alumno)

        ' The table-level Copy must also return the typed table class, not a plain DataTable, and
        ' keep the row values.
        Dim books = Assert.IsType(Of DataSet23.T_InventarioDataTable)(data.T_Inventario.Copy())
        Assert.Equal("MAT-01", books(0).Codigo_del_Libro)
    End Sub

    <Fact>
    Public Sub Empty_field_throws_naming_column_and_table_and_is_reported_null()
        Dim data As New DataSet23()
        Dim given = data.T_Entregas.NewT_EntregasRow()
        data.T_Entregas.AddT_EntregasRow(given)

        Assert.True(given.IsRecibido_porNull())
        ' Reading a null field through the typed property throws StrongTypingException naming the
        ' column and table, so callers check IsRecibido_porNull first. SetRecibido_porNull
        ' restores the null state after a value has been set.
        Dim ex = Assert.Throws(Of StrongTypingException)(Function() given.Recibido_por)
        Assert.Contains("'Recibido_por' in table 'T_Entregas'", ex.Message)
        given.Recibido_por = "portero"
        Assert.False(given.IsRecibido_porNull())
        given.SetRecibido_porNull()
        Assert.True(given.IsRecibido_porNull())
    End Sub

    <Fact>
    Public Sub Key_column_is_read_only_and_unique()
        Dim data = Filled()
        Dim student = data.T_Alumnos(0)
        Assert.Throws(Of ReadOnlyException)(Sub() student.No_Registro = 7)

        Dim loan = data.T_Prestamos.NewT_PrestamosRow()
        ' The new row gets a duplicate No_Prestamo. Setting it works while the row is still
        ' detached, and the unique constraint only fires when the row is added.
        loan.No_Prestamo = data.T_Prestamos(0).No_Prestamo
        Assert.Throws(Of ConstraintException)(Sub() data.T_Prestamos.AddT_PrestamosRow(loan))
    End Sub

    <Fact>
    Public Sub Value_longer_than_255_characters_is_refused()
        Dim book = Filled().T_Inventario(0)
        ' The column accepts up to 255 characters. At 256 it throws ArgumentException, and the
        ' failed assignment leaves the earlier 255-character value in place.
        book.Cantidad = New String("9"c, 255)
        Assert.Throws(Of ArgumentException)(Sub() book.Cantidad = New String("9"c, 256))
        Assert.Equal(255, book.Cantidad.Length)
    End Sub

    <Fact>
    Public Sub Removing_a_table_clears_its_typed_property()
        Dim data As New DataSet23()
        ' Removing T_Entregas from Tables sets its typed property to Nothing, while the other
        ' properties keep pointing at their tables.
        data.Tables.Remove("T_Entregas")
        Assert.Null(data.T_Entregas)
        Assert.Same(data.Tables("T_Prestamos"), data.T_Prestamos)
    End Sub
End Class
