/*
 * Builds, reads and summarises the bank-statement and billing forms of a finance dialog. Each
 * Render method adds labelled controls to the field host from a stored input object. The Read
 * methods collect the current control values into a contract input through
 * CenterFinanceContract.InputFields, and the Summary methods append derived figures to the summary
 * panel. Which controls appear depends on the shared _entity and _command values and on the _view,
 * _options and Item data the class already holds. The bank form keeps the imported rows and file
 * hash in _bankRows and _bankHash, so ReadBank sends exactly the rows that were previewed.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TranslateX;
namespace Almanac;

internal sealed partial class CenterFinanceDialog
{
    private readonly bool _contractClosureAvailable;
    private readonly bool _creditAvailable;
    private int _creditInvoiceRevision;
    private readonly CenterFinanceService _service;
    private readonly SchoolModuleNavigation _navigation;
    private readonly LanguageX _language;
    private readonly string _scope;
    private readonly bool _writeAllowed;
    private readonly ContentDialog _dialog;
    private JObject _view;
    private JObject _preview;
    private JObject _options;
    private JObject _baseline;
    private JObject _pendingFields;
    private long _id;
    private bool _busy;
    private bool _closed;
    private bool _loading;
    private bool _fresh;
    private bool _staged;
    private int _editEpoch;
    private bool _calculating;
    private bool _partManual;
    private ComboBox _printer;
    private readonly bool _bankAvailable;
    private readonly bool _exportAvailable;
    private Func<Task> _pendingNavigation;
    private string _uiBaseline;
    private string _fieldBaseline;
    private bool _allowClose;
    private readonly bool _packageClosureAvailable;
    private int _closurePackageRevision;
    private readonly bool _refundCorrectionAvailable;
    private int _refundCorrectionRevision;
    private readonly bool _reportsAvailable;
    private readonly bool _locationsAvailable;
    private readonly CenterFinanceLocationService _locationService;
    private ComboBox _managementPrinter;
    private JObject _managementResult;
    private readonly bool _staffFinanceAvailable;

    void RenderBank(JObject input)
    {
        // The rows are deep-cloned so later changes to _bankRows leave the caller's input
        // untouched. A null input, or one without a rows array, starts with an empty list, and a
        // missing fileSha256 becomes an empty string.
        _bankRows = input?["rows"] as JArray is null ? new JArray() : (JArray)((JArray)input["rows"]).DeepClone(); _bankHash = input?.Value<string>("fileSha256") ?? "";
        Field("bankAccount","Сметка на центарот од изводот",80,input?.Value<string>("bankAccount")??"");
        Field("statementReference","Број на банкарски извод",120,input?.Value<string>("statementReference")??"");
        DateField("from","Извод од",input?.Value<string>("from")??"");
        DateField("until","Извод до",input?.Value<string>("until")??"");
        // The delimiter offers comma, semicolon or tab, and defaults to comma.
        Choice("csvDelimiter","CSV разделувач",new[]{(",",T("Запирка")),(";",T("Точка-запирка")),("\t",T("Табулатор"))},",");
        Text(_fieldsHost,T("Увозот е UTF-8 CSV со точни колони: transaction_id,date,direction,amount,currency,reference. Датум YYYY-MM-DD, насока credit/debit, износ со точка и две децимали, валута MKD."));
        var pick = new Button(); Wire(pick, "Избери CSV извод за преглед", "FinanceBankImport", ImportBank); _fieldsHost.Children.Add(pick);
        // The rows host is cleared before it is refilled, so a repeated render shows the statement
        // lines once.
        _bankRowsHost.Children.Clear(); _fieldsHost.Children.Add(_bankRowsHost); BankRows(_bankRowsHost,_bankRows,_bankHash);
    }
    /// <summary>
    /// Three commands share this reader: "match" and "unmatch" build small command inputs, and
    /// anything else is read as a full bank statement.
    /// </summary>
    JObject ReadBank()
    {
        if(_command=="match"){
            var record=((_fields["recordId"] as ComboBox)?.SelectedItem as ComboBoxItem)?.DataContext as JObject;
            // Matching needs a record chosen from the loaded list. Its DataContext holds the
            // record JSON, and without it the read throws AlmanacValueException.
            if(record is null)throw new AlmanacValueException(false);
            // expectedRecordRevision carries the revision of the record as it was loaded into the
            // combo box, and the two checkboxes turn into plain booleans.
            return CenterFinanceContract.InputFields("match",new JObject{["lineId"]=Number("lineId",false),["recordId"]=Number("recordId",false),["expectedRecordRevision"]=record.Value<int>("revision"),["allowDateDifference"]=(_fields["allowDateDifference"] as CheckBox)?.IsChecked==true,["allowReferenceDifference"]=(_fields["allowReferenceDifference"] as CheckBox)?.IsChecked==true});
        }
        if(_command=="unmatch")return CenterFinanceContract.InputFields("unmatch",new JObject{["matchId"]=Number("matchId",false)});
        // The statement input takes its hash and rows from the last import rather than from any
        // visible field.
        return CenterFinanceContract.InputFields("bank_statement",new JObject{["bankAccount"]=Value("bankAccount"),["statementReference"]=Value("statementReference"),["fileSha256"]=_bankHash,["from"]=Value("from"),["until"]=Value("until"),["rows"]=_bankRows.DeepClone()});
    }
    /// <summary>
    /// Writes a header with the row count and hash, then up to 50 rows. For a 120-row statement it
    /// shows "120", lists rows 1–50 and adds the notice that the calculation still covers every
    /// row.
    /// </summary>
    void BankRows(StackPanel host,JArray rows,string hash)
    {
        Text(host,T("Редови на извод")+": "+rows.Count+" · SHA-256: "+hash);
        // Only direction "credit" is labelled inflow. Any other value is shown as outflow.
        foreach(var row in rows.OfType<JObject>().Take(50))Text(host,"#"+row.Value<long>("lineId")+" · "+row.Value<string>("date")+" · "+T(row.Value<string>("direction")=="credit"?"Прилив":"Одлив")+" · "+Display(row.Value<string>("amount"))+" · "+row.Value<string>("transactionId")+" · "+row.Value<string>("reference"));
        if(rows.Count>50)Text(host,T("Прикажани се првите 50 редови. Пресметката го опфаќа целиот извод."));
    }
    void BankReadOnly(JObject input)
    {
        // Only bank_statement entities are shown here. The input must contain a rows array,
        // because it is cast directly.
        if(_entity!="bank_statement")return;
        Text(_fieldsHost,T("Сметка на центарот од изводот")+": "+input.Value<string>("bankAccount")+" · "+input.Value<string>("statementReference"));
        BankRows(_fieldsHost,(JArray)input["rows"],input.Value<string>("fileSha256"));
    }
    void BankSummary(JObject payload, JObject balance = null)
    {
        if(_entity!="bank_statement")return;
        // Minor units are divided by 100 as decimals and formatted with two places in invariant
        // culture, so creditMinor 123450 becomes "1234.50" before Display.
        Text(_summary,T("Прилив")+": "+Display(((decimal)payload.Value<long>("creditMinor")/100).ToString("0.00",System.Globalization.CultureInfo.InvariantCulture))+" · "+T("Одлив")+": "+Display(((decimal)payload.Value<long>("debitMinor")/100).ToString("0.00",System.Globalization.CultureInfo.InvariantCulture)));
        if(balance is not null)Text(_summary,T("Усогласени редови")+": "+balance.Value<long>("matchedLineCount")+" / "+balance.Value<long>("bankLineCount"));
        // The chosen cash record appears only when the current preview carries a proposal with a
        // record.
        var record=_preview?["proposal"]?["record"] as JObject;if(record is not null)Text(_summary,T("Избран паричен запис")+": "+record.Value<string>("number")+" · #"+record.Value<long>("id"));
    }
    Task BankCommandForm(string command)
    {
        // _loading stays true while the controls are rebuilt. The finally block records
        // _uiBaseline from the finished form, so later fingerprint comparisons reflect user edits
        // only.
        _command=command;_loading=true;try{ResetFields();
            // For unmatch, the choices are the active matches in _view, labelled with id, record
            // number and amount.
            if(command=="unmatch")Choice("matchId","Активно банкарско поврзување",((JArray)_view["matches"]).OfType<JObject>().Select(m=>(m.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),"#"+m.Value<long>("id")+" · "+m.Value<string>("recordNumber")+" · "+Display(m.Value<string>("amount")))),"");
            else{
                // Statement lines that already appear in _view matches are left out, so a line
                // cannot be offered for a second match.
                Choice("lineId","Ред на извод за поврзување",((JArray)Item["payload"]["input"]["rows"]).OfType<JObject>().Where(row=>!((JArray)_view["matches"]).OfType<JObject>().Any(m=>m.Value<long>("lineId")==row.Value<long>("lineId"))).Select(row=>(row.Value<long>("lineId").ToString(System.Globalization.CultureInfo.InvariantCulture),"#"+row.Value<long>("lineId")+" · "+Display(row.Value<string>("amount"))+" · "+row.Value<string>("transactionId"))),"");
                // The record choice starts empty, and LoadBankRecords fills it for the selected
                // line.
                Choice("recordId","Избран паричен запис",Array.Empty<(string,string)>(),"");var load=new Button();Wire(load,"Вчитај уплати / поврати за избраниот ред","FinanceBankLoadRecords",()=>LoadBankRecords());_fieldsHost.Children.Add(load);
                BillingCheck("allowDateDifference","Директорско одобрување на разлика во датум",false);BillingCheck("allowReferenceDifference","Директорско одобрување на разлика во референца",false);Text(_fieldsHost,T("Сметката, насоката и износот мора да се совпаѓаат. Изборот не врши банкарски трансфер."));
            }Summary();
        }finally{_loading=false;_uiBaseline=FormFingerprint(true);}return Task.CompletedTask;
    }
    /// <summary>
    /// before == 0 loads the first page and clears the record list. A nonzero value is the id
    /// cursor from the previous page, and that page's records are appended.
    /// </summary>
    async Task LoadBankRecords(long before=0)
    {
        var line=Number("lineId",false);var row=((JArray)Item["payload"]["input"]["rows"]).OfType<JObject>().Single(b=>b.Value<long>("lineId")==line);var combo=(ComboBox)_fields["recordId"];if(before==0)combo.Items.Clear();
        // A credit line searches posted payments and any other direction searches posted refunds.
        // After the await, the results are dropped if the dialog has closed or the user picked
        // another line meanwhile.
        var result=await _service.PageAsync(row.Value<string>("direction")=="credit"?"payment":"refund","posted",before);if(_closed||line!=Number("lineId",false))return;
        // A record is kept only if its method is "bank" and its amount string equals the row's
        // amount string exactly.
        foreach(var record in ((JArray)result["items"]).OfType<JObject>().Where(record=>record["payload"]["input"].Value<string>("method")=="bank"&&record["payload"].Value<string>("amount")==row.Value<string>("amount")))combo.Items.Add(new ComboBoxItem{Tag=record.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),Content=record.Value<string>("number")+" · "+record["payload"]["input"].Value<string>("reference"),DataContext=record});
        // When more pages exist, a button is added that loads the next page from nextBeforeId.
        if(result.Value<bool>("hasMore")){var next=new Button();Wire(next,"Следна","FinanceBankNextRecords",()=>LoadBankRecords(result.Value<long>("nextBeforeId")));_fieldsHost.Children.Add(next);}Changed();
    }
    /// <summary>
    /// True for the three kinds that this billing form renders.
    /// </summary>
    static bool BillingEntity(string kind)=>kind=="billing_policy"||kind=="package"||kind=="usage";
    void BillingCheck(string key,string label,bool selected)
    {
        // The checkbox is registered in _fields under its key so the Read methods can find it.
        // Both checking and unchecking call Changed.
        var box=new CheckBox{Content=T(label),IsChecked=selected};Id(box,"FinanceField-"+key);_fields.Add(key,box);_fieldsHost.Children.Add(box);box.Checked+=(_,_)=>Changed();box.Unchecked+=(_,_)=>Changed();
    }
    /// <summary>
    /// There are three layouts: billing_policy, package, and a final branch for usage that any
    /// other entity also reaches.
    /// </summary>
    void RenderBilling(JObject input)
    {
        // This local Value reads from the input object, not from the controls, and gives an empty
        // string when the input or the key is missing.
        string Value(string key)=>input?.Value<string>(key)??"";
        if(_entity=="billing_policy"){
            Text(_fieldsHost,T("Една единица е еден термин. Одржан час не е автоматски наплатлив. Откажан термин не троши пакет."));
            Field("code","Код на правило",80,Value("code"));
            Choice("programId","Програма",((JArray)_options["programs"]).OfType<JObject>().Select(p=>(p.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),p.Value<string>("name"))),Value("programId"));
            DateField("validFrom","Важи од",Value("validFrom"));DateField("validUntil","Важи до",Value("validUntil"));
            // Each of the six flags starts checked only when the input holds true for it.
            foreach(var row in new[]{("presentBillable","Присутен: наплатлив термин"),("absentBillable","Ненајавено отсуство: наплатлив термин"),("announcedBillable","Најавено отсуство: наплатлив термин"),("presentConsumes","Присутен: троши единица од пакет"),("absentConsumes","Ненајавено отсуство: троши единица од пакет"),("announcedConsumes","Најавено отсуство: троши единица од пакет")})BillingCheck(row.Item1,row.Item2,input?.Value<bool?>(row.Item1)==true);
            Choice("makeupMode","Правило за надоместување",new[]{("same_as_regular",T("Според редовното правило")),("free_if_original_consumed",T("Без повторна наплата ако првичниот исход потрошил пакет"))},Value("makeupMode"));
            Field("basisReference","Основа на правило",250,Value("basisReference"));Field("basisSha256","SHA-256 на евидентираната основа",64,Value("basisSha256"));
            return;
        }
        if(_entity=="package"){
            Text(_fieldsHost,T("Правото на пакет потекнува од веќе издадено задолжување за пакет. Не создава нова наплата."));
            // Until the load button runs, the only purchase-charge option is the currently stored
            // id, shown as "#id".
            var selected=Value("purchaseChargeId");Choice("purchaseChargeId","Задолжување за купен пакет",selected.Length>0?new[]{(selected,"#"+selected)}:Array.Empty<(string,string)>(),selected);var option=new Button();Wire(option,"Вчитај издадени пакети","FinanceLoadPackagePurchases",()=>LoadPackagePurchases());_fieldsHost.Children.Add(option);
            DateField("validFrom","Важи од",Value("validFrom"));DateField("validUntil","Важи до",Value("validUntil"));return;
        }
        Text(_fieldsHost,T("Исходот се пресметува од заверениот час, присуството и одобреното правило. Трошење пакет не се задолжува повторно."));
        Choice("payerId","Плаќач",Payers(),Value("payerId"));
        Choice("enrollmentId","Запишување",((JArray)_options["enrollments"]).OfType<JObject>().Select(e=>(e.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),"#"+e.Value<long>("id")+" · "+e.Value<string>("holderName")+" · "+e.Value<string>("programName"))),Value("enrollmentId"));
        Choice("termId","Термин",((JArray)_options["billingTerms"]).OfType<JObject>().Select(t=>(t.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),"#"+t.Value<long>("id")+" · "+t.Value<string>("date")+" · "+t.Value<string>("title"))),Value("termId"));
        Choice("billingPolicyId","Одобрено правило за наплата",((JArray)_options["billingPolicies"]).OfType<JObject>().Select(p=>(p.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),p["input"].Value<string>("code")+" · "+p.Value<string>("number"))),Value("billingPolicyId"));
        // Option "0" stands for no package, and an empty stored value selects it.
        Choice("packageId","Пакет",new[]{("0",T("Без пакет: поединечен исход"))}.Concat(((JArray)_options["packages"]).OfType<JObject>().Select(p=>(p.Value<long>("id").ToString(System.Globalization.CultureInfo.InvariantCulture),"#"+p.Value<long>("id")+" · "+p.Value<string>("payerName")+" · "+p["input"].Value<long>("units")+" · "+p.Value<string>("validUntil")))),Value("packageId")=="" ? "0" : Value("packageId"));
    }
    /// <summary>
    /// Reads the controls in the same three layouts as RenderBilling.
    /// </summary>
    JObject ReadBillingFields()
    {
        var obj=new JObject();
        // The basis hash is upper-cased before it is sent, and the program id is read with false
        // as Number's second argument.
        if(_entity=="billing_policy"){foreach(var key in new[]{"code","validFrom","validUntil","makeupMode","basisReference"})obj[key]=Value(key);obj["programId"]=Number("programId",false);obj["basisSha256"]=Value("basisSha256").ToUpperInvariant();foreach(var key in new[]{"presentBillable","absentBillable","announcedBillable","presentConsumes","absentConsumes","announcedConsumes"})obj[key]=(_fields[key] as CheckBox)?.IsChecked==true;}
        else if(_entity=="package"){obj["purchaseChargeId"]=Number("purchaseChargeId",false);obj["validFrom"]=Value("validFrom");obj["validUntil"]=Value("validUntil");}
        else {foreach(var key in new[]{"payerId","enrollmentId","termId","billingPolicyId"})obj[key]=Number(key,false);obj["packageId"]=Number("packageId",true);}
        // The raw field object is passed through InputFields with the current entity as its kind.
        return CenterFinanceContract.InputFields(_entity,obj);
    }
    void BillingSummary(JObject payload, JObject balance=null)
    {
        // Purchased units come from the payload, while used and remaining units appear only when a
        // balance is supplied.
        if(_entity=="package"){Text(_summary,T("Купени единици")+": "+payload.Value<long>("initialUnits"));if(balance is not null)Text(_summary,T("Искористени единици")+": "+balance.Value<long>("usedUnits")+" · "+T("Преостанати единици")+": "+balance.Value<long>("remainingUnits"));}
        // Usage shows billable and consumed units. A packageId above zero is reported as covered
        // by a package, otherwise as an individual charge.
        if(_entity=="usage"){Text(_summary,T("Наплатливи единици")+": "+payload.Value<long>("billableUnits")+" · "+T("Потрошени единици")+": "+payload.Value<long>("consumedUnits"));Text(_summary,T(payload["input"].Value<long>("packageId")>0?"Покриено со пакет":"За поединечно задолжување"));}
    }
}
