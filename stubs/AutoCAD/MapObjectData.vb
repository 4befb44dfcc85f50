' Stand-in for the AutoCAD Map 3D API (Map application, project and object data), plain and in memory.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.Gis.Map
    Public Class MapException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public NotInheritable Class HostMapApplicationServices
        Public Shared ReadOnly Property Application As New MapApplication
    End Class

    Public Class MapApplication
        ''' <summary>The project of the active drawing; a disposed one is replaced by a new one over the same data.</summary>
        Public ReadOnly Property ActiveProject As Project.ProjectModel
            Get
                Dim db As Database = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
                If db.Project Is Nothing OrElse db.Project.IsDisposed Then db.Project = New Project.ProjectModel(db)
                Return db.Project
            End Get
        End Property
        Public ReadOnly Property Exporter As New ImportExport.Exporter
        Public ReadOnly Property Importer As New ImportExport.Importer
    End Class

    Namespace Constants
        Public Enum DataType
            map_no_type = 0
            map_int = 1
            map_real = 2
            map_char = 3
            map_point = 4
            map_bol = 5
        End Enum
        Public Enum TableType
            ObjectDataTable = 1
            LinkTemplate = 2
            AllTables = 7
        End Enum
        Public Enum OpenMode
            OpenForRead = 0
            OpenForWrite = 1
            OpenForNotify = 2
        End Enum
    End Namespace

    Namespace Project
        Public Class ProjectModel
            Implements IDisposable
            Private ReadOnly pDb As Database
            Friend IsDisposed As Boolean
            Friend Sub New(db As Database)
                pDb = db
            End Sub
            Private Function Data() As Database
                If IsDisposed Then Throw New ObjectDisposedException("ProjectModel")
                Return pDb
            End Function
            Public ReadOnly Property ODTables As ObjectData.Tables
                Get
                    Return Data.ODTables
                End Get
            End Property
            Public ReadOnly Property Topologies As Topology.Topologies
                Get
                    Return Data.Topologies
                End Get
            End Property
            Public ReadOnly Property MapUtility As New Utilities.MapUtility
            ''' <summary>
            ''' The table type is ignored and the names of the object data tables are always
            ''' returned, even when link templates are asked for, which in Map gives a different
            ''' list.
            ''' </summary>
            Public Function GetTableList(tableType As Constants.TableType) As System.Collections.Specialized.StringCollection
                GetTableList = New System.Collections.Specialized.StringCollection
                GetTableList.AddRange(Data.ODTables.Names.ToArray)
            End Function
            Public Sub Dispose() Implements IDisposable.Dispose
                IsDisposed = True
            End Sub
        End Class
    End Namespace

    Namespace Utilities
        Public Class MapUtility
            Public Function NewODFieldDefinitions() As ObjectData.FieldDefinitions
                Return New ObjectData.FieldDefinitions
            End Function
        End Class

        Public Class MapValue
            Public Property Type As Constants.DataType
            Private pValue As Object
            Public Sub New(type As Constants.DataType)
                Me.Type = type
                Select Case type
                    Case Constants.DataType.map_int : pValue = 0
                    Case Constants.DataType.map_real : pValue = 0.0
                    Case Else : pValue = ""
                End Select
            End Sub
            Public ReadOnly Property StrValue As String
                Get
                    Return Convert.ToString(pValue, Globalization.CultureInfo.InvariantCulture)
                End Get
            End Property
            Public ReadOnly Property Int32Value As Integer
                Get
                    Return CInt(pValue)
                End Get
            End Property
            Public ReadOnly Property DoubleValue As Double
                Get
                    Return CDbl(pValue)
                End Get
            End Property
            ''' <summary>Takes a value converted to the field's type; an untyped value takes the type of what it is given.</summary>
            Public Function Assign(value As Object) As MapValue
                If TypeOf value Is MapValue Then value = CType(value, MapValue).pValue
                If Type = Constants.DataType.map_no_type Then
                    Type = If(TypeOf value Is Integer OrElse TypeOf value Is Long, Constants.DataType.map_int,
                           If(TypeOf value Is Double, Constants.DataType.map_real, Constants.DataType.map_char))
                End If
                Select Case Type
                    Case Constants.DataType.map_int : pValue = CInt(value)
                    Case Constants.DataType.map_real : pValue = CDbl(value)
                    Case Else : pValue = CStr(value)
                End Select
                Return Me
            End Function
        End Class
    End Namespace

    Namespace ObjectData
        Public Class FieldDefinition
            Public Property Name As String
            Public Property Description As String
            Public Property Type As Constants.DataType
        End Class

        Public Class FieldDefinitions
            Private ReadOnly pFields As New List(Of FieldDefinition)
            Public Function Add(name As String, description As String, type As Constants.DataType, index As Integer) As FieldDefinition
                If GetColumnIndex(name) >= 0 Then Throw New MapException("Field '" & name & "' exists")
                Add = New FieldDefinition With {.Name = name, .Description = description, .Type = type}
                pFields.Insert(Math.Min(Math.Max(index, 0), pFields.Count), Add)
            End Function
            Public ReadOnly Property Count As Integer
                Get
                    Return pFields.Count
                End Get
            End Property
            Default Public ReadOnly Property Item(index As Integer) As FieldDefinition
                Get
                    Return pFields(index)
                End Get
            End Property
            Public Function GetColumnIndex(name As String) As Integer
                Return pFields.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            End Function
        End Class

        Public Class Record
            Implements IDisposable
            Friend ReadOnly Values As New List(Of Utilities.MapValue)
            Public Property TableName As String = ""
            Public Shared Function Create() As Record
                Return New Record
            End Function
            Public ReadOnly Property Count As Integer
                Get
                    Return Values.Count
                End Get
            End Property
            Default Public ReadOnly Property Item(index As Integer) As Utilities.MapValue
                Get
                    Return Values(index)
                End Get
            End Property
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class

        Public Class Records
            Implements IEnumerable, IDisposable
            Private ReadOnly pRecords As List(Of Record)
            Friend Sub New(records As IEnumerable(Of Record))
                pRecords = records.ToList
            End Sub
            Public ReadOnly Property Count As Integer
                Get
                    Return pRecords.Count
                End Get
            End Property
            Default Public ReadOnly Property Item(index As Integer) As Record
                Get
                    Return pRecords(index)
                End Get
            End Property
            Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
                Return pRecords.GetEnumerator
            End Function
            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class

        Public Class Table
            Public ReadOnly Property Name As String
            Public ReadOnly Property FieldDefinitions As FieldDefinitions
            Public Property Description As String
            Friend Sub New(name As String, fields As FieldDefinitions, description As String)
                Me.Name = name : Me.FieldDefinitions = fields : Me.Description = description
            End Sub
            Public Sub InitRecord(rec As Record)
                rec.Values.Clear()
                For i As Integer = 0 To FieldDefinitions.Count - 1
                    rec.Values.Add(New Utilities.MapValue(FieldDefinitions(i).Type))
                Next
                rec.TableName = Name
            End Sub
            ''' <summary>Attaches a copy of the record to the entity, which then has an extension dictionary.</summary>
            Public Sub AddRecord(rec As Record, ent As Entity)
                Dim copy As New Record With {.TableName = Name}
                For i As Integer = 0 To FieldDefinitions.Count - 1
                    copy.Values.Add(New Utilities.MapValue(FieldDefinitions(i).Type).Assign(rec(i)))
                Next
                ent.ODRecords.Add(copy)
                If ent.ExtDictionary Is Nothing Then
                    ent.ExtDictionary = New DBObject
                    If ent.Database IsNot Nothing Then ent.Database.AddObject(ent.ExtDictionary)
                End If
            End Sub
            Public Sub AddRecord(rec As Record, id As ObjectId)
                AddRecord(rec, CType(id.Obj, Entity))
            End Sub
            ''' <summary>
            ''' The filter, open mode and openErased flag are ignored, and the records returned are
            ''' the entity's own objects, so changing a value changes the attached data at once; in
            ''' Map, edited records are written back with Records.UpdateRecord.
            ''' </summary>
            Public Function GetObjectTableRecords(filter As UInteger, ent As Entity, mode As Constants.OpenMode, openErased As Boolean) As Records
                Return New Records(ent.ODRecords.Where(Function(r) String.Equals(r.TableName, Name, StringComparison.OrdinalIgnoreCase)))
            End Function
            Public Function GetObjectTableRecords(filter As UInteger, id As ObjectId, mode As Constants.OpenMode, openErased As Boolean) As Records
                Return GetObjectTableRecords(filter, CType(id.Obj, Entity), mode, openErased)
            End Function
        End Class

        Public Class Tables
            Private ReadOnly pDb As Database
            Private ReadOnly pTables As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
            Friend Sub New(db As Database)
                pDb = db
            End Sub
            Friend ReadOnly Property Names As List(Of String)
                Get
                    Return pTables.Values.Select(Function(t) t.Name).ToList
                End Get
            End Property
            ''' <summary>
            ''' The xdata flag is ignored, so records always go to the entity's record list with an
            ''' extension dictionary, while in Map a true flag stores them as extended data.
            ''' </summary>
            Public Sub Add(name As String, fields As FieldDefinitions, description As String, xdata As Boolean)
                If pTables.ContainsKey(name) Then Throw New MapException("Table '" & name & "' exists")
                pTables(name) = New Table(name, fields, description)
            End Sub
            ''' <summary>Removes the table and its records from every object of the drawing.</summary>
            Public Sub RemoveTable(name As String)
                If Not pTables.Remove(name) Then Throw New MapException("Table '" & name & "' is not defined")
                ' Only model space objects are visited here, so records on objects elsewhere stay
                ' attached, unlike Map, which removes the table's data from the whole drawing.
                For Each id As ObjectId In pDb.ModelSpace
                    id.Obj.ODRecords.RemoveAll(Function(r) String.Equals(r.TableName, name, StringComparison.OrdinalIgnoreCase))
                Next
            End Sub
            Public Function IsTableDefined(name As String) As Boolean
                Return pTables.ContainsKey(name)
            End Function
            Default Public ReadOnly Property Item(name As String) As Table
                Get
                    If Not pTables.ContainsKey(name) Then Throw New MapException("Table '" & name & "' is not defined")
                    Return pTables(name)
                End Get
            End Property
            Public ReadOnly Property TablesCount As Integer
                Get
                    Return pTables.Count
                End Get
            End Property
            Public Function GetObjectRecords(filter As UInteger, ent As Entity, mode As Constants.OpenMode, openErased As Boolean) As Records
                Return New Records(ent.ODRecords)
            End Function
        End Class
    End Namespace
End Namespace
