' Stand-in for ADODB (ActiveX Data Objects) and the Jet engine, which cannot be had here: only the
' members that frmRinnovo calls. The rows are kept in a plain text file at the connection string's
' Data Source, one line a row: the table's name, then field=value pairs, separated by tabs.
Imports System.Text.RegularExpressions

Namespace ADODB
    Public Enum CursorTypeEnum
        adOpenKeyset = 1
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Class Connection
        Public Property ConnectionString As String
        Friend Percorso As String

        Public Sub Open()
            Dim builder As New Data.Common.DbConnectionStringBuilder()
            builder.ConnectionString = ConnectionString
            Percorso = CStr(builder("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Sub

        Public Sub Close()
            Percorso = Nothing
        End Sub
    End Class

    Public Class Field
        Private ReadOnly mRiga As Dictionary(Of String, String)
        Private ReadOnly mNome As String

        Friend Sub New(ByVal riga As Dictionary(Of String, String), ByVal nome As String)
            mRiga = riga
            mNome = nome
        End Sub

        Public Property Value As Object
            Get
                Dim valore As String = Nothing
                mRiga.TryGetValue(mNome, valore)
                ' Values come back as strings, and an unknown field gives Nothing rather than
                ' ADO's error.
                Return valore
            End Get
            Set(ByVal valore As Object)
                mRiga(mNome) = Convert.ToString(valore, Globalization.CultureInfo.InvariantCulture)
            End Set
        End Property
    End Class

    Public Class Recordset
        Private mConnessione As Connection
        Private mTabella As String
        Private mRighe As New List(Of Dictionary(Of String, String))
        Private mAltreRighe As New List(Of String)
        Private mPosizione As Integer

        ''' <summary>
        ''' Cursor and lock type are ignored and the SQL is not run: only the table after FROM is
        ''' read, so a WHERE clause has no effect, unlike ADO.
        ''' </summary>
        Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
            mConnessione = ActiveConnection
            mTabella = Regex.Match(Source, "\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            mRighe.Clear()
            mAltreRighe.Clear()
            mPosizione = 0
            ' A missing file gives an empty recordset here, where Jet would fail to open.
            If Not IO.File.Exists(mConnessione.Percorso) Then Exit Sub
            For Each linea As String In IO.File.ReadAllLines(mConnessione.Percorso)
                Dim parti() As String = linea.Split(ControlChars.Tab)
                If Not String.Equals(parti(0), mTabella, StringComparison.OrdinalIgnoreCase) Then
                    mAltreRighe.Add(linea)
                    Continue For
                End If
                Dim riga As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each coppia As String In parti.Skip(1)
                    Dim uguale As Integer = coppia.IndexOf("="c)
                    riga(coppia.Substring(0, uguale)) = coppia.Substring(uguale + 1)
                Next
                mRighe.Add(riga)
            Next
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return mPosizione >= mRighe.Count
            End Get
        End Property

        Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                Return New Field(mRighe(mPosizione), Name)
            End Get
        End Property

        Public Sub AddNew()
            mRighe.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
            mPosizione = mRighe.Count - 1
        End Sub

        Public Sub Update()
            Dim linee As New List(Of String)(mAltreRighe)
            For Each riga In mRighe
                linee.Add(mTabella & ControlChars.Tab & String.Join(ControlChars.Tab, riga.Select(Function(c) c.Key & "=" & c.Value)))
            Next
            IO.File.WriteAllLines(mConnessione.Percorso, linee)
        End Sub

        Public Sub Close()
            mRighe.Clear()
            mAltreRighe.Clear()
            mConnessione = Nothing
        End Sub
    End Class
End Namespace
