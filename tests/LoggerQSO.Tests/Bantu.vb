Imports System.Reflection

' The tests share one qsolog.db next to the test host, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: a fresh database, and the forms' private controls, fields and handlers by name.
''' </summary>
Friend Module Bantu
    Private Const Pribadi As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Sub DatabaseBaru()
        If File.Exists(Database.DbPath) Then File.Delete(Database.DbPath)
        Database.InitializeDatabase()
    End Sub

    ''' <summary>
    ''' A WithEvents control is stored in a field named with a leading underscore.
    ''' </summary>
    Public Function Ambil(Of T)(obj As Object, nama As String) As T
        Dim f = If(obj.GetType().GetField(nama, Pribadi), obj.GetType().GetField("_" & nama, Pribadi))
        Return CType(f.GetValue(obj), T)
    End Function

    Public Sub Atur(obj As Object, nama As String, nilai As Object)
        obj.GetType().GetField(nama, Pribadi).SetValue(obj, nilai)
    End Sub

    Public Sub Jalankan(obj As Object, handler As String)
        obj.GetType().GetMethod(handler, Pribadi).Invoke(obj, {obj, EventArgs.Empty})
    End Sub

    Public Function TambahQso(kegiatanId As Integer, callsign As String, band As String, mode As String, Optional serial As String = "001") As Long
        Return Database.InsertQso(kegiatanId, callsign, band, "14.074", "", mode, "", "", "2026-12-15", "14:05:30", "59", "57", serial, "012", "", "", "", "")
    End Function
End Module
