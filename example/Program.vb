' Example: records students, books, a loan and a return in a DataSet23,
' saves it as XML with its schema and reads it back.
Module Program
    Sub Main()
        Dim data As New DataSet23()
        ' AddT_AlumnosRow takes the column values in order and returns the new typed row. ana is
        ' kept so that the loan and the return below copy its name, RNE, Modalidad, Curso and
        ' Seccion from the row instead of repeating the strings.
        Dim ana = data.T_Alumnos.AddT_AlumnosRow("2026", "Ana Pérez", "RNE-001", "Bachillerato", "1", "A", "secretaria", "2026-03-02")
        data.T_Alumnos.AddT_AlumnosRow("2026", "Luis Gómez", "RNE-002", "Bachillerato", "2", "B", "secretaria", "2026-03-02")
        data.T_Inventario.AddT_InventarioRow("2026", "Álgebra", "Baldor", "Cultural", "30", "Matemática", "MAT-01", "Bachillerato", "1", "A", "bibliotecaria", "2026-02-20")
        data.T_Inventario.AddT_InventarioRow("2026", "Lengua 2", "Ruiz", "Santillana", "25", "Lengua", "LEN-02", "Bachillerato", "2", "B", "bibliotecaria", "2026-02-20")
        data.T_Prestamos.AddT_PrestamosRow("2026", ana.Nombre_del_Alumno, ana.RNE_del_Alumno, ana.Modalidad, ana.Curso, ana.Seccion, "MAT-01", "Álgebra", "Baldor", "Cultural", "Matemática", "bibliotecaria", "2026-03-10")
        ' AddT_EntregasRow takes the RNE after Seccion, but AddT_PrestamosRow above takes it right
        ' after the name. Reusing one argument list for both would put values in the wrong
        ' columns.
        data.T_Entregas.AddT_EntregasRow("2026", ana.Nombre_del_Alumno, ana.Modalidad, ana.Curso, ana.Seccion, ana.RNE_del_Alumno, "MAT-01", "Álgebra", "Baldor", "Cultural", "Matemática", "bibliotecaria", "2026-11-30")

        ' The tests expect No_Registro to start at 0 and rise by one for each added row, so key 1
        ' finds the second student, Luis Gómez, not Ana.
        Dim found = data.T_Alumnos.FindByNo_Registro(1)
        Console.WriteLine($"Student 1: {found.Nombre_del_Alumno} ({found.RNE_del_Alumno})")

        Dim file = Path.Combine(Path.GetTempPath(), "DataSet23-example.xml")
        ' WriteSchema stores the schema together with the rows. The file name is fixed, so each
        ' run overwrites the previous file.
        data.WriteXml(file, XmlWriteMode.WriteSchema)
        Dim loaded As New DataSet23()
        loaded.ReadXml(file)
        Console.WriteLine($"Read back from {file}")

        For Each s As DataSet23.T_AlumnosRow In loaded.T_Alumnos
            Console.WriteLine($"T_Alumnos    #{s.No_Registro}: {s.Nombre_del_Alumno}, {s.Curso} {s.Seccion}")
        Next
        For Each b As DataSet23.T_InventarioRow In loaded.T_Inventario
            Console.WriteLine($"T_Inventario #{b.No_Registro}: {b.Codigo_del_Libro} {b.Nombre_del_Libro}, {b.Cantidad} copies")
        Next
        For Each p As DataSet23.T_PrestamosRow In loaded.T_Prestamos
            Console.WriteLine($"T_Prestamos  #{p.No_Prestamo}: {p.Codigo_del_Libro} to {p.Nombre_del_Alumno} on {p.Fecha_de_Prestamo} by {p.Entregado_por}")
        Next
        For Each r As DataSet23.T_EntregasRow In loaded.T_Entregas
            Console.WriteLine($"T_Entregas   #{r.No_Entrega}: {r.Codigo_del_Libro} from {r.Nombre_del_Alumno} on {r.Fecha_de_Entrega} by {r.Recibido_por}")
        Next
    End Sub
End Module
