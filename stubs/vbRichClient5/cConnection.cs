// Stand-in for the vbRichClient5 COM library (a VB6 SQLite wrapper the till program registers):
// the members VelleTo calls late-bound through CreateObject("vbRichClient5.cConnection"),
// doing the work on a SQLite file through System.Data.SQLite.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;

namespace vbRichClient5
{
    [ComVisible(true)]
    [ProgId("vbRichClient5.cConnection")]
    public class cConnection : IDisposable
    {
        private SQLiteConnection _cn;

        public string FileName { get; private set; }

        /// <summary>
        /// Opens (or, with createIfNotExists, creates) the database file. The password is the
        /// file's encryption key; an unencrypted file opens with an empty one.
        /// </summary>
        public bool OpenDB(string fileName, string password = "", bool createIfNotExists = false)
        {
            var arquivo = Path.DirectorySeparatorChar == '/' ? fileName.Replace('\\', '/') : fileName;
            if (!createIfNotExists && !File.Exists(arquivo))
                throw new FileNotFoundException("Banco de dados não encontrado", arquivo);
            var csb = new SQLiteConnectionStringBuilder { DataSource = arquivo, Version = 3 };
            if (!string.IsNullOrEmpty(password)) csb.Password = password;
            CloseDB();
            _cn = new SQLiteConnection(csb.ToString());
            _cn.Open();
            FileName = arquivo;
            return true;
        }

        public void CloseDB()
        {
            _cn?.Dispose();
            _cn = null;
        }

        public int Execute(string sql)
        {
            using (var cmd = Comando(sql))
                return cmd.ExecuteNonQuery();
        }

        public cRecordset OpenRecordset(string sql)
        {
            var dt = new DataTable();
            using (var cmd = Comando(sql))
            using (var da = new SQLiteDataAdapter(cmd))
                da.Fill(dt);
            return new cRecordset(dt);
        }

        private SQLiteCommand Comando(string sql)
        {
            if (_cn == null) throw new InvalidOperationException("Banco de dados não aberto (OpenDB)");
            return new SQLiteCommand(sql, _cn);
        }

        public void Dispose() => CloseDB();
    }

    /// <summary>
    /// Rows of a query, read forward: rs("campo").Value, rs.EOF, rs.MoveNext, rs.RecordCount.
    /// </summary>
    [ComVisible(true)]
    public class cRecordset
    {
        private readonly DataTable _dt;
        private int _pos;

        public cRecordset(DataTable dt) { _dt = dt; }

        public int RecordCount => _dt.Rows.Count;
        public bool EOF => _pos >= _dt.Rows.Count;
        public bool BOF => _pos < 0 || _dt.Rows.Count == 0;
        public int AbsolutePosition => _pos + 1;
        public DataTable DataTable => _dt;

        public void MoveNext() { if (_pos < _dt.Rows.Count) _pos++; }
        public void MoveFirst() { _pos = 0; }
        public void MoveLast() { _pos = _dt.Rows.Count - 1; }

        public cField this[object campo]
        {
            get
            {
                if (EOF) throw new InvalidOperationException("Sem registro corrente (EOF)");
                var col = campo is string nome ? _dt.Columns[nome] : _dt.Columns[Convert.ToInt32(campo)];
                if (col == null) throw new ArgumentException("Campo inexistente: " + campo);
                return new cField(col.ColumnName, _dt.Rows[_pos][col]);
            }
        }

        public cField Fields(object campo) => this[campo];
    }

    [ComVisible(true)]
    [DefaultMember("Value")]
    public class cField
    {
        public cField(string name, object value) { Name = name; Value = value; }
        public string Name { get; }
        public object Value { get; }
        public override string ToString() => Convert.ToString(Value);
    }
}
