/*
 * Reads a comma-separated file into one dictionary per data row, keyed by the header names, and
 * writes rows back out with quoting. Reading relies on the VisualBasic TextFieldParser for quoted
 * fields. Writing builds the text in memory and saves it as UTF-8 with a byte order mark.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.VisualBasic.FileIO;

namespace Almanac
{
    /// <summary>RFC-4180-kompatibler CSV-Import und -Export.</summary>
    public static class SchoolCsvService
    {
        public static IReadOnlyList<IReadOnlyDictionary<string,string>> Read(string path)
        {
            using var parser=new TextFieldParser(path,Encoding.UTF8);
            parser.TextFieldType=FieldType.Delimited;
            parser.SetDelimiters(",");
            parser.HasFieldsEnclosedInQuotes=true;
            // Whitespace inside fields is kept here. Get trims values on access instead.
            parser.TrimWhiteSpace=false;
            // An empty file yields an empty list rather than a header-only result.
            if(parser.EndOfData)return Array.Empty<IReadOnlyDictionary<string,string>>();
            // Headers are trimmed and lower-cased. The row dictionaries are also case-insensitive,
            // so "Name" and " NAME" reach the same column.
            var headers=parser.ReadFields()?.Select(value=>value.Trim().ToLowerInvariant()).ToArray()??Array.Empty<string>();
            var rows=new List<IReadOnlyDictionary<string,string>>();
            while(!parser.EndOfData)
            {
                var fields=parser.ReadFields()??Array.Empty<string>();
                var row=new Dictionary<string,string>(StringComparer.OrdinalIgnoreCase);
                // Short rows pad the missing columns with empty strings, and fields beyond the
                // header count are dropped. With duplicate headers the later column wins.
                for(int i=0;i<headers.Length;i++)row[headers[i]]=i<fields.Length?fields[i]:string.Empty;
                rows.Add(row);
            }
            return rows;
        }
        /// <summary>
        /// A key missing from the row returns an empty string, not an exception.
        /// </summary>
        public static string Get(IReadOnlyDictionary<string,string> row,string key)=>row.TryGetValue(key,out var value)?value.Trim():string.Empty;
        public static void Write(string path,IEnumerable<string> headers,IEnumerable<IEnumerable<string>> rows)
        {
            var csv=new StringBuilder();
            csv.AppendLine(string.Join(',',headers.Select(Escape)));
            foreach(var row in rows)csv.AppendLine(string.Join(',',row.Select(Escape)));
            File.WriteAllText(path,csv.ToString(),new UTF8Encoding(true));
        }
        static string Escape(string source)
        {
            var raw=source??string.Empty;
            // Only values containing a comma, a quote, CR or LF are quoted, with inner quotes
            // doubled, so a"b becomes "a""b". Null is written as an empty field.
            return raw.IndexOfAny(new[]{',','"','\r','\n'})<0?raw:"\""+raw.Replace("\"","\"\"")+"\"";
        }
    }

}
