/*
 * Shows a record's revision history, collects a decision number and reason to certify or archive a
 * record, and prints either the current selection or an annual document. History and corrections
 * go through _service, and a confirmed correction reloads the list with LoadAsync. Printing opens
 * an audit permit, lets the user pick a printer and options, checks export rights again, then
 * passes the matching rows or a server-built document to a print helper. The permit is cancelled
 * if the dialog is dismissed and completed only after printing.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Threading.Tasks;
using Windows.Storage.Pickers;
using WinRT.Interop;

namespace Almanac;

public sealed partial class KindergartenPage : Page
{
    private async Task ShowHistoryAsync(JObject row)
    {
        // Each history entry becomes one text block with a date, revision, action and user line,
        // then decision and reason lines, then one line per field in _definition["fields"]. A
        // field value is blank when the entry has no "fields" object.
        var rows=(await _service.SendAsync("history",_module,null,row.Value<long>("id"))).Value<JArray>("items")
            .OfType<JObject>().Select(entry=>$"{entry["date"]} · #{entry["revision"]} · {entry["action"]} · {T("Корисник")} {entry["userId"]}\n{T("Решение")}: {entry["decision"]}\n{T("Причина")}: {entry["reason"]}\n"
            +string.Join("\n",_definition["fields"].OfType<JObject>().Select(field=>$"{T((string)field["mk"])}: {entry["fields"]?[(string)field["key"]]}"))).ToList();
        StackPanel content=new(){Spacing=12};
        foreach(var text in rows)content.Children.Add(new TextBlock{Text=text,TextWrapping=TextWrapping.Wrap});
        // Hides the loading indicator and shows the record list before the modal dialog opens.
        _loading.IsLoading=false;_records.Visibility=Visibility.Visible;
        await new ContentDialog{XamlRoot=XamlRoot,RequestedTheme=ActualTheme,Title=T("Историја на исправки"),Content=new ScrollViewer{Content=content,MaxHeight=560},CloseButtonText=T("Затвори")}.ShowAsync();
    }

    /// <summary>
    /// An action of "archive" gives the archive title, and any other action gives the certify
    /// title.
    /// </summary>
    private async Task CorrectAsync(string action,JObject row)
    {
        StackPanel content=new(){Spacing=12};
        // The archives module warns that certification locks the whole school year, and other
        // modules say that certified records need a decision number and reason.
        content.Children.Add(new TextBlock{Text=T(_module=="archives"?"Заверката ја заклучува целата воспитна година за понатамошни промени.":"Заверените записи се исправаат само со број на решение и причина."),TextWrapping=TextWrapping.Wrap});
        var decision=new TextBox{Header=T("Број на решение")};var reason=new TextBox{Header=T("Причина")};
        content.Children.Add(decision);content.Children.Add(reason);
        // Decision and reason are sent as typed, with no local check for empty text. The row's id
        // and revision go with them, and the list reloads after the audit call.
        if(await new ContentDialog{XamlRoot=XamlRoot,RequestedTheme=ActualTheme,DefaultButton=ContentDialogButton.Primary,Title=T(action=="archive"?"Архивирај":"Завери запис"),Content=content,PrimaryButtonText=T("Потврди"),CloseButtonText=T("Откажи")}.ShowAsync()==ContentDialogResult.Primary)
        {await RunAsync(()=>_service.AuditAsync(_module,new(){["action"]=action,["id"]=row.Value<string>("id"),["revision"]=row.Value<int>("revision"),["decision"]=decision.Text,["reason"]=reason.Text}),true);await LoadAsync();}
    }

    /// <summary>
    /// With annual false, prints the rows matching the current selection. With annual true, prints
    /// a server document for the loaded year and state.
    /// </summary>
    private async Task PrintAsync(bool annual = false)
    {
        try
        {
            // These checks run before the permit is opened, so a failure starts no audit and its
            // message reaches the status bar through the catch.
            RequireComplete();_service.RequireExport(_module);
            // Await using disposes the permit when the try block ends, on every path.
            await using var permit=await _service.BeginAuditAsync(_module,"print");
            var rows=MatchingRows();
            ComboBox printers=new(){Header=T("Печатач"),HorizontalAlignment=HorizontalAlignment.Stretch};
            foreach(string printer in System.Drawing.Printing.PrinterSettings.InstalledPrinters)printers.Items.Add(printer);
            // Preselects the system's default printer.
            printers.SelectedItem=new System.Drawing.Printing.PrinterSettings().PrinterName;
            // The paper-dimension option works only when the definition has a legalForm, and the
            // structured extract only for the children module.
            CheckBox paperDimensions=new(){Content=T("Димензии според правилникот"),IsChecked=false,IsEnabled=_definition?["legalForm"]!=null};
            CheckBox structured=new(){Content=T("Структуриран извод со сите полиња и исправки"),IsChecked=false,IsEnabled=_module=="children"};
            StackPanel content=new(){Spacing=12};
            content.Children.Add(printers);
            if(annual)content.Children.Add(paperDimensions);
            if(annual&&_module=="children")content.Children.Add(structured);
            if(annual)content.Children.Add(new TextBlock{Text=T("Целосен електронски извод за избраната година. Потпишаните хартиени оригинали се чуваат одделно."),TextWrapping=TextWrapping.Wrap});
            if(!annual)content.Children.Add(new TextBlock{Text=T("Сите записи од тековниот избор")+": "+rows.Count,TextWrapping=TextWrapping.Wrap});
            // If the dialog is dismissed or no printer is selected, the permit is cancelled
            // instead of completed.
            if(await new ContentDialog{XamlRoot=XamlRoot,RequestedTheme=ActualTheme,DefaultButton=ContentDialogButton.Primary,Title=T(annual?"Печати годишен документ":"Печати евиденција"),Content=content,PrimaryButtonText=T("Печати"),CloseButtonText=T("Откажи")}.ShowAsync()!=ContentDialogResult.Primary||printers.SelectedItem is not string selected)
            {await permit.CancelAsync();return;}
            _service.RequireExport(_module);
            if(!annual)
                KindergartenPrint.Print(_institutionName,T(_definition.Value<string>("mk")),_definition,rows,T,_owner,selected);
            else
            {
                SetBusy(true,true);
                var printed=await _service.SendAsync("document",_module,null,0,0,_loadedYear,0,"","",null,_loadedState);
                // statutory_returns uses the statistics printer, and children without the
                // structured option uses the main register. Everything else, including structured
                // children, uses the generic document printer.
                if(_module=="statutory_returns")
                    KindergartenStatisticsPrint.Print(_institutionName,printed,selected,T);
                else if(_module=="children"&&!(structured.IsChecked??false))
                    KindergartenMainRegisterPrint.Print(_institutionName,printed,selected,paperDimensions.IsChecked??false,T);
                else
                    KindergartenDocumentPrint.Print(_institutionName,_definition,printed,selected,T,paperDimensions.IsChecked??false);
            }
            // Reached only if the print helper returns without throwing. The finally block clears
            // the busy state after success, cancellation and failure alike.
            await permit.CompleteAsync();
        }
        catch(Exception exception){_status.Message=T(exception.Message);_status.IsOpen=true;}
        finally{SetBusy(false);}
    }
}
