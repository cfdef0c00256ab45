#!/usr/bin/env bash
# Creates the PCS and SMS databases from PCS.sql and SMS.sql on a SQL Server (by default the SQL Server
# stand-in on 127.0.0.1,14330), dropping their tables first. Needs Mono's C# shell (mono-complete).
#   create-databases.sh [server] [PCS database] [SMS database]
set -euo pipefail
cd "$(dirname "$0")"
server=${1:-${VALTATIA_SQL_SERVER:-127.0.0.1,14330}}
for pair in "${2:-PCS}:PCS.sql" "${3:-SMS}:SMS.sql"; do
  db=${pair%%:*}; script=$PWD/${pair#*:}
  csharp -r:System.Data.dll -e "
    var strSql = System.IO.File.ReadAllText(\"$script\");
    using (var scConnection = new System.Data.SqlClient.SqlConnection(\"Data Source=$server;Initial Catalog=$db;User ID=sa;Password=Valtatia1\")) {
      scConnection.Open();
      foreach (var strPart in System.Text.RegularExpressions.Regex.Split(strSql, @\";\s*(?:\r?\n|$)\")) {
        var strStatement = System.Text.RegularExpressions.Regex.Replace(strPart, @\"^\s*--.*$\", \"\", System.Text.RegularExpressions.RegexOptions.Multiline).Trim();
        if (strStatement.Length == 0) continue;
        var strTable = System.Text.RegularExpressions.Regex.Match(strStatement, @\"^CREATE TABLE \[([^\]]+)\]\").Groups[1].Value;
        new System.Data.SqlClient.SqlCommand(\"DROP TABLE IF EXISTS [\" + strTable + \"]\", scConnection).ExecuteNonQuery();
        new System.Data.SqlClient.SqlCommand(strStatement, scConnection).ExecuteNonQuery();
      }
    }
    System.Console.WriteLine(\"$db created from $script\");"
done
