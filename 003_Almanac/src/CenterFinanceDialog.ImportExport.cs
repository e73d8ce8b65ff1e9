/*
 * Moves finance data between the dialog and files by importing a bank CSV into the bank rows view
 * and exporting a management report as a CSV with a JSON manifest beside it. Each picker is bound
 * to the owner window before use, and each flow returns quietly when the user cancels or the
 * dialog has closed. ShowAsync loads the charge list before the dialog appears.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Sockets;
using System.Runtime.ExceptionServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Windows.ApplicationModel.DataTransfer;
using Windows.Data.Xml.Dom;
using Windows.Storage;
using Windows.Storage.Pickers;
using Windows.UI;
using WinRT.Interop;

namespace Almanac
{
    internal sealed partial class CenterFinanceDialog
    {
        private async Task ImportBank()
        {
            FileOpenPicker picker = new FileOpenPicker { FileTypeFilter = { ".csv" } };
            InitializeWithWindow.Initialize(picker, _navigation.OwnerHwnd);
            StorageFile file = await picker.PickSingleFileAsync();
            if (file == null || _closed) return;
            byte[] content;
            await using (FileStream stream = File.OpenRead(file.Path))
            {
                long length = stream.Length;
                // 2097152 bytes is 2 MiB; empty files are rejected too.
                if (length < 1 || length > 2097152)
                    throw new AlmanacValueException(false);
                using (MemoryStream memory = new MemoryStream())
                {
                    byte[] chunk = new byte[8192];
                    int count;
                    while ((count = await stream.ReadAsync(chunk)) > 0)
                    {
                        // The cap is checked again while reading, because the stream can yield
                        // more bytes than its length reported at open.
                        if (memory.Length + count > 2097152)
                            throw new AlmanacValueException(false);
                        await memory.WriteAsync(chunk.AsMemory(0, count));
                    }
                    content = memory.ToArray();
                }
            }
            // The parse result supplies the rows, a SHA-256 of the file, and from/until dates in
            // yyyy-MM-dd form that drive the two date pickers.
            JObject parsed = CenterBankCsv.Parse(content, Value("csvDelimiter"));
            _bankRows = (JArray)parsed["rows"];
            _bankHash = parsed.Value<string>("fileSha256");
            foreach (String name in new[] { "from", "until" })
                ((CalendarDatePicker)_fields[name]).Date = DateTimeOffset.ParseExact(
                    parsed.Value<string>(name),
                    "yyyy-MM-dd",
                    CultureInfo.InvariantCulture);
            // Clearing first stops rows from an earlier import from staying on screen beside the
            // new ones.
            _bankRowsHost.Children.Clear();
            BankRows(_bankRowsHost, _bankRows, _bankHash);
            Changed();
        }

        private async Task ExportManagement()
        {
            if (!ExportAllowed)
                throw new DesktopAccessException();
            var filters = ManagementFilters();
            FileSavePicker picker = new FileSavePicker();
            // The name joins the first two filter values, "P" plus the third, and "-L" plus the
            // fourth only when locations are available.
            picker.SuggestedFileName =
                $"Almanac-management-{filters.Item1}-{filters.Item2}-P{filters.Item3.ToString(CultureInfo.InvariantCulture)}{(_locationsAvailable ? "-L" + filters.Item4.ToString(CultureInfo.InvariantCulture) : "")}";
            picker.FileTypeChoices.Add("CSV", new List<string> { ".csv" });
            InitializeWithWindow.Initialize(picker, _navigation.OwnerHwnd);
            StorageFile file = await picker.PickSaveFileAsync();
            if (file == null || _closed) return;
            // The old result is dropped before fetching, so a failed fetch leaves no stale report
            // shown.
            _managementResult = null;
            _managementRows.Children.Clear();
            JObject input = await FetchManagement(filters);
            // Access is checked again after the await, since the dialog can close or permissions
            // can change while the fetch runs.
            if (_closed || !ReportAllowed || !ExportAllowed)
                throw new DesktopAccessException();
            SensitiveDataAccess.Require(
                _navigation.School.Role,
                "financial",
                SensitiveDataAccess.Operation.Export);
            // The manifest is a copy of the response without the CSV text and rows, so report.csv
            // gets a report.csv.manifest.json holding only the metadata, the file name and the
            // institution name.
            JObject export = (JObject)input.DeepClone();
            export.Remove("csv");
            export.Remove("rows");
            export["csvFileName"] = Path.GetFileName(file.Path);
            export["institutionDisplayName"] = _navigation.School.Short_Name;
            // UTF8Encoding(false) writes no byte order mark.
            await File.WriteAllTextAsync(file.Path, input.Value<string>("csv"), new UTF8Encoding(false));
            await File.WriteAllTextAsync(
                file.Path + ".manifest.json",
                export.ToString(Formatting.Indented),
                new UTF8Encoding(false));
            RenderManagement(input);
            Text(_managementRows, T("Зачувани се управниот извештај и контролниот документ."), "FinanceManagementSaved");
        }

        internal async Task ShowAsync()
        {
            // Charges are loaded before the dialog opens, and it is not shown if it closed during
            // that load.
            await Run(() => List("charge", 0L));
            try
            {
                if (_closed) return;
                await _dialog.ShowAsync();
            }
            finally
            {
                // Invalidate runs even when showing throws or returns early.
                Invalidate();
            }
        }
    }
}
