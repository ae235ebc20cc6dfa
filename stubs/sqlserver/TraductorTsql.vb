' Sustituto de SQL Server: traduce al paso el T-SQL del programa al dialecto de MariaDB. Solo lo que
' usan las consultas de src/Program.vb; el texto de esas consultas no se toca en el programa.
Public Module TraductorTsql
    Private Const Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Function TraducirTsql(sql As String) As String
        Dim s = Regex.Replace(sql, "(\[?\b(Parkingestion|saga)\]?\.)?\[?\bdbo\]?\.", "", Opciones)
        s = Regex.Replace(s, "\[([^\]]*)\]", "`$1`")
        s = Regex.Replace(s, "(?<![`\w])#(\w+)", "`#$1`")
        s = Regex.Replace(s, "\bCONVERT\s*\(\s*DATE\s*,", "DATE(", Opciones)
        s = Regex.Replace(s, "\bDATEADD\s*\(", "TIMESTAMPADD(", Opciones)
        s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "NOW()", Opciones)
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", Opciones)
        s = Regex.Replace(s, "\s*WITH\s*\(\s*ROWLOCK\s*\)|\s*COLLATE\s+DATABASE_DEFAULT", "", Opciones)
        Dim limite = Regex.Match(s, "\bTOP\s*\(?\s*(\d+)\s*\)?", Opciones)
        If limite.Success Then s = s.Remove(limite.Index, limite.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & limite.Groups(1).Value
        If Regex.IsMatch(s, "^\s*CREATE\s+TABLE\s+`#", Opciones) Then
            s = Regex.Replace(s, "^\s*CREATE\s+TABLE", "CREATE TEMPORARY TABLE", Opciones)
            s = Regex.Replace(s, "\bFLOAT\b", "DOUBLE", Opciones)
        End If
        ' MERGE ... WHEN MATCHED AND ... THEN UPDATE ... WHEN NOT MATCHED THEN INSERT ...
        Dim fusion = Regex.Match(s, "^\s*MERGE\s+INTO\s+(\S+)\s+AS\s+(\w+)\s+USING\s+(\S+)\s+AS\s+(\w+)\s+ON\s+(.*?)\s+" &
                                    "(?:WHEN\s+MATCHED\s+AND\s+(.*?)\s+THEN\s+UPDATE\s+SET\s+(.*?)\s+)?" &
                                    "WHEN\s+NOT\s+MATCHED\s+THEN\s+INSERT\s*(\(.*?\))\s*VALUES\s*\((.*)\)\s*;?\s*$", Opciones)
        If fusion.Success Then
            Dim g = fusion.Groups
            s = ""
            If g(6).Success Then s = $"UPDATE {g(1)} AS {g(2)} JOIN {g(3)} AS {g(4)} ON {g(5)} SET {g(7)} WHERE {g(6)}; "
            s &= $"INSERT INTO {g(1)} {g(8)} SELECT {g(9)} FROM {g(3)} AS {g(4)} WHERE NOT EXISTS (SELECT 1 FROM {g(1)} AS {g(2)} WHERE {g(5)})"
        End If
        Return s
    End Function
End Module
