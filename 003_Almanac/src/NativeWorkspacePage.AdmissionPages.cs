/*
 * Builds the admission and consent screens of this page from portal queries, and each load clears
 * and refills its target panel. The two admission listings keep their page index in a local
 * variable captured by a nested Load function, so the paging buttons change that index and call
 * Load again. The consent listing keeps its index in the _consentPage field and reruns the whole
 * method instead. Which buttons a card offers depends on each record's state and kind.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Documents;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Threading.Tasks;
using Windows.Graphics.Printing;

namespace Almanac;

public sealed partial class NativeWorkspacePage: Page
{
    /// <summary>
    /// Lists one child's admission records in rows and appends the paging buttons to the same
    /// panel, after the cards.
    /// </summary>
    async Task AdmissionPageAsync(long childId,Panel rows)
    {
        var page=0;
        async Task Load()
        {
            var data=await _service.PortalAsync("admission_page",new JObject{["kind"]="",["childId"]=childId,["page"]=page,["filter"]=""});
            rows.Children.Clear();
            foreach(var it in Items(data,"items").OfType<JObject>())
            {var state=it.Value<string>("state")??"";var card=new StackPanel{Spacing=8};
                card.Children.Add(Text($"{AdmissionTitle(it.Value<string>("kind")??"")} · {it.Value<string>("number")}",17));
                card.Children.Add(Text(AdmissionState(state),15));card.Children.Add(FieldsView(it["fields"] as JObject??new JObject()));
                // Approved or signed records get a document print; only approved records of kind
                // "admission" also get the confirmation print, which passes true.
                if(state=="approved"||state=="signed")ActionButton(card,"Печати документ",()=>AdmissionPrintAsync(it,false));
                if(state=="approved"&&it.Value<string>("kind")=="admission")ActionButton(card,"Печати потврда",()=>AdmissionPrintAsync(it,true));
                rows.Children.Add(new Border{Style=(Style)Application.Current.Resources["AlmanacCardStyle"],Child=card});
            }
            // This check runs before the paging panel is added, so the empty message shows only
            // when no card was added.
            if(rows.Children.Count==0)rows.Children.Add(Text(T("нема записи"),15));
            var paging=new FlowPanel{Spacing=8};rows.Children.Add(paging);
            // The backward button appears only when page is above zero, so the index never goes
            // negative.
            if(page>0)ActionButton(paging,"Претходна",()=>Run(async()=>{page--;await Load();},true));
            if(data.Value<bool>("hasMore"))ActionButton(paging,"Следна",()=>Run(async()=>{page++;await Load();},true));
        }
        await Load();
    }
    /// <summary>
    /// Cards and paging use separate panels here, so the paging panel is cleared on its own each
    /// time Load runs.
    /// </summary>
    async Task AdmissionApplicationPageAsync(long childId,FlowPanel cards,FlowPanel paging,Func<Task> back)
    {
        var page=0;
        async Task Load()
        {
            var result=await _service.PortalAsync("admission_page",new JObject{["kind"]="application",["childId"]=childId,["page"]=page});
            cards.Children.Clear();
            foreach(var it in Items(result,"items").OfType<JObject>())
            {var number=it.Value<string>("number");if(string.IsNullOrWhiteSpace(number))number="#"+it["id"];
                // Opening a card fetches that record by id and stores the current listing in
                // _listing before the detail view opens, with back passed through.
                AddChildDossierCard(cards,"\uE8A5",number,[F(it,"year"),AdmissionState(it.Value<string>("state")??"")],()=>Run(async()=>{var detail=await _service.PortalAsync("admission_get",new JObject{["id"]=it["id"]});_listing=result;await AdmissionDetailAsync(detail,back);},true));
            }
            if(cards.Children.Count==0)cards.Children.Add(Text(T("нема записи"),15));
            paging.Children.Clear();
            if(page>0)ActionButton(paging,"Претходна",()=>Run(async()=>{page--;await Load();},true));
            if(result.Value<bool>("hasMore"))ActionButton(paging,"Следна",()=>Run(async()=>{page++;await Load();},true));
        }
        await Load();
    }
    async Task ConsentsAsync()
    {
        // Only active rows offer withdrawal, which limits the basis text to 2000 characters and
        // reloads the list only when EditAsync returns true.
        var data=await _service.PortalAsync("consent_list",new JObject{["page"]=_consentPage});DossierPage(T("Согласности"),data,row=>{
                    if(row?.Value<bool>("active")==true)ActionButton(_actions,"Повлечи",()=>Run(async()=>{var form=new NativeForm(_language);form.Children.Add(Text(row.Value<string>("purpose"),15));form.Children.Add(Text(T("Повлекувањето го зачувува оригиналот и историјата. Не брише деловни податоци."),15));
                        form.Text("withdrawalBasis","Основ и документ за повлекување","",true,true,false);((TextBox)form.Inputs["withdrawalBasis"]).MaxLength=2000;
                        if(await EditAsync("Повлечи согласност",form,values=>_consents.ChangeAsync("withdraw",row,values),"Зачувај",false,360))await ConsentsAsync();},true));
                    if(row!=null)ActionButton(_actions,"Историја",()=>Run(()=>ConsentHistoryAsync(row),true));},true);
        ActionButton(_actions,"Нова согласност",()=>Run(()=>NewConsentAsync(data),true));
        // Changing _consentPage and calling ConsentsAsync again rebuilds the whole dossier page
        // for the new index.
        if(_consentPage>0)ActionButton(_actions,"Претходна",()=>Run(async()=>{_consentPage--;await ConsentsAsync();},true));
        if(data.Value<bool>("hasMore"))ActionButton(_actions,"Следна",()=>Run(async()=>{_consentPage++;await ConsentsAsync();},true));
    }
}
