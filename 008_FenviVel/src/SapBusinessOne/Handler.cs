/*
 * Creates SAP Business One sales orders through the SAPbobsCOM DI API from a batch of task
 * objects, then reports each outcome. For each task it reaches, the method opens its own Company
 * connection from the task's credentials. It then copies every non-empty string field of the task
 * onto a Documents object of type oOrders, parsing numbers, dates and enum codes as it goes, and
 * calls Add to save the order before disconnecting. Child collections such as expenses, lines and
 * their sub-rows, packages, special lines and withholding data are filled row by row, with Add
 * called between rows. Any exception is stored in the response's error. The response then goes to
 * Poller.SendResponse, and the text logged for that task goes to Logger.Log.
 */
using System;

namespace FenviVel.SapBusinessOne
{
    /// <summary>
    /// Holds no state of its own. All work happens in the static method below, so callers never
    /// create a Handler, and two calls share nothing except the external Poller and Logger they
    /// both use.
    /// </summary>
    public class Handler
    {
        /// <summary>
        /// Processes the tasks one after another on the calling thread and returns nothing. Results
        /// leave only through Poller.SendResponse and Logger.Log. host and key are not read here;
        /// they are only passed on to SendResponse with each task's response. A failure inside the
        /// try block affects only that task. An exception thrown outside it ends the whole call and
        /// skips the remaining tasks. Such exceptions include a null array, a null element, or a
        /// failure in SendResponse or Log.
        /// </summary>
        public static void ProcessCreateSalesOrderTasks(CreateSalesOrderTask[] sapBusinessOneCreateSalesOrderTasks, string host, string key)
        {
            // Tasks run strictly in array order with no parallelism, so the time for a batch is
            // the sum of each task's connect, build and save time. An empty array makes the method
            // return at once without connecting to anything.
            for (int i = 0; i < sapBusinessOneCreateSalesOrderTasks.Length; i++)
            {
                CreateSalesOrderTask sapBusinessOneCreateSalesOrderTask = sapBusinessOneCreateSalesOrderTasks[i];

                // The log starts with the task ID, and each step appends a CRLF-separated line, so
                // a failed task's log shows how far it got before the exception text. This line
                // runs outside the try block, so a null element in the array throws here and ends
                // the whole batch instead of producing an error response.
                string log = "sapBusinessOneCreateSalesOrderTask " + sapBusinessOneCreateSalesOrderTask.ID;

                // The response is built before the try block so the catch block can fill in its
                // error and the send after the block can always use it. ID and type are copied
                // first, so even a task that fails at its first step is reported under the right
                // identity. On success, the code never assigns error.
                CreateSalesOrderTaskResponse taskResponse = new CreateSalesOrderTaskResponse();
                taskResponse.id = sapBusinessOneCreateSalesOrderTask.ID;
                taskResponse.type = sapBusinessOneCreateSalesOrderTask.Type;

                // Declared outside the try block so the catch block can reach it to disconnect. It
                // stays null only if the Company constructor itself throws, which is why the catch
                // block checks for null before calling Disconnect.
                SAPbobsCOM.Company company = null;
                try
                {
                    log += "\r\nCreating company";
                    // A new Company object and connection are made for every task, even when
                    // several tasks target the same database. The connection is opened and closed
                    // inside this one loop pass and never shared across tasks.
                    company = new SAPbobsCOM.Company();

                    // ServerType is cast straight to the DI API's server-type enum, so the task
                    // must carry that enum's numeric value. C# allows a cast from any number to an
                    // enum, so a value with no matching member is not rejected here. It only fails
                    // later, if at all, when Connect uses it.
                    company.DbServerType = (SAPbobsCOM.BoDataServerTypes)sapBusinessOneCreateSalesOrderTask.ServerType;
                    company.DbUserName = sapBusinessOneCreateSalesOrderTask.DatabaseUserName;
                    company.DbPassword = sapBusinessOneCreateSalesOrderTask.DatabasePassword;
                    // CompanyDB names the company database to open. It is set together with the
                    // database login above, which Connect uses unless UseTrusted switches to the
                    // trusted login instead.
                    company.CompanyDB = sapBusinessOneCreateSalesOrderTask.Database;

                    company.Server = sapBusinessOneCreateSalesOrderTask.Server;
                    // UseTrusted is copied as-is from the task. Together with DbUserName and
                    // DbPassword above, it decides which database login Connect uses.
                    company.UseTrusted = sapBusinessOneCreateSalesOrderTask.UseTrusted;

                    // Like ServerType, Language is cast numerically to the DI API's language enum
                    // without a range check, so the task's number passes through unchanged.
                    company.language = (SAPbobsCOM.BoSuppLangs)sapBusinessOneCreateSalesOrderTask.Language;
                    // UserName and Password are the Business One application login, separate from
                    // the database login set above. Neither is written to the log, unlike the
                    // steps around them.
                    company.UserName = sapBusinessOneCreateSalesOrderTask.UserName;
                    company.Password = sapBusinessOneCreateSalesOrderTask.Password;

                    // This is the only field checked with IsNullOrEmpty. A null LicenseServer is
                    // tolerated and simply leaves the Company's own default in place. The order
                    // fields further down use .Length and would throw on null.
                    if (!string.IsNullOrEmpty(sapBusinessOneCreateSalesOrderTask.LicenseServer))
                    {
                        company.LicenseServer = sapBusinessOneCreateSalesOrderTask.LicenseServer;
                    }

                    log += "\r\nConnecting";
                    // Connect reports success as 0 and failure as any other value, which the check
                    // below relies on. The raw result is appended to the log in either case, so a
                    // failed connection's number appears in the log once before the exception
                    // text.
                    int result = company.Connect();
                    log += "\r\nResult: " + result;

                    // Nothing has been built yet when this check fails. The exception jumps
                    // straight to the catch block, which disconnects.
                    if (result != 0)
                    {
                        // The error code and description are read straight after the failed
                        // Connect, before any other call on company, so they describe that
                        // failure. They are joined into the exception message below.
                        int errorCode = company.GetLastErrorCode();
                        string errorDescription = company.GetLastErrorDescription();

                        // The message has the form "<code>: <description>". It ends up both in the
                        // log and in taskResponse.error through the catch block, which stores the
                        // exception's full ToString text, stack trace included.
                        throw new Exception(errorCode + ": " + errorDescription);
                    }

                    log += "\r\nCreating sales order";
                    // GetBusinessObject returns a general object that is cast to Documents. With
                    // oOrders it is a sales order that exists only in memory until Add is called
                    // further down. If any exception occurs before then, the half-filled object is
                    // abandoned and nothing is saved.
                    SAPbobsCOM.Documents sapBusinessOneSalesOrder = (SAPbobsCOM.Documents)company.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders);

                    log += "\r\nAdding data";

                    // Each header assignment in this block follows one rule: an empty string
                    // leaves the Documents property at whatever value the object already holds. A
                    // non-empty string is parsed and assigned. A null string throws
                    // NullReferenceException on .Length, which ends the task in the catch block
                    // with no order saved. So the task object must give every field a string, even
                    // if it is empty.
                    if (sapBusinessOneCreateSalesOrderTask.Address.Length > 0) { sapBusinessOneSalesOrder.Address = sapBusinessOneCreateSalesOrderTask.Address; }
                    if (sapBusinessOneCreateSalesOrderTask.Address2.Length > 0) { sapBusinessOneSalesOrder.Address2 = sapBusinessOneCreateSalesOrderTask.Address2; }
                    if (sapBusinessOneCreateSalesOrderTask.AgentCode.Length > 0) { sapBusinessOneSalesOrder.AgentCode = sapBusinessOneCreateSalesOrderTask.AgentCode; }
                    // int.Parse accepts optional sign and surrounding white space under the
                    // current culture, so " 42 " becomes 42. "42.0" throws FormatException and
                    // "3000000000" throws OverflowException. Either exception lands in the catch
                    // block as the task's error.
                    if (sapBusinessOneCreateSalesOrderTask.AnnualInvoiceDeclarationReference.Length > 0) { sapBusinessOneSalesOrder.AnnualInvoiceDeclarationReference = int.Parse(sapBusinessOneCreateSalesOrderTask.AnnualInvoiceDeclarationReference); }
                    // Yes/no style fields carry the enum's numeric value as text. For example, "1"
                    // is parsed to 1 and cast to BoYesNoEnum. The cast accepts any int, so a
                    // number with no matching member is passed on unchanged and left to the DI API
                    // to accept or reject on Add.
                    if (sapBusinessOneCreateSalesOrderTask.ApplyCurrentVATRatesForDownPaymentsToDraw.Length > 0) { sapBusinessOneSalesOrder.ApplyCurrentVATRatesForDownPaymentsToDraw = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ApplyCurrentVATRatesForDownPaymentsToDraw); }
                    // The task field ApplyTaxOnFirstInstalment maps onto the document property
                    // ApplyTaxOnFirstInstallment. The spellings differ, so a text search for one
                    // name will not find the other.
                    if (sapBusinessOneCreateSalesOrderTask.ApplyTaxOnFirstInstalment.Length > 0) { sapBusinessOneSalesOrder.ApplyTaxOnFirstInstallment = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ApplyTaxOnFirstInstalment); }
                    if (sapBusinessOneCreateSalesOrderTask.ArchiveNonremovableSalesQuotation.Length > 0) { sapBusinessOneSalesOrder.ArchiveNonremovableSalesQuotation = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ArchiveNonremovableSalesQuotation); }
                    // DateTime.Parse uses the current thread culture, so the same text can give
                    // different dates on differently configured hosts. "03/04/2024" is 4 March
                    // under en-US and 3 April under en-GB. A string with no time gives midnight of
                    // that day.
                    if (sapBusinessOneCreateSalesOrderTask.AssetValueDate.Length > 0) { sapBusinessOneSalesOrder.AssetValueDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.AssetValueDate); }
                    if (sapBusinessOneCreateSalesOrderTask.ATDocumentType.Length > 0) { sapBusinessOneSalesOrder.ATDocumentType = sapBusinessOneCreateSalesOrderTask.ATDocumentType; }
                    if (sapBusinessOneCreateSalesOrderTask.AttachmentEntry.Length > 0) { sapBusinessOneSalesOrder.AttachmentEntry = int.Parse(sapBusinessOneCreateSalesOrderTask.AttachmentEntry); }
                    if (sapBusinessOneCreateSalesOrderTask.AuthorizationCode.Length > 0) { sapBusinessOneSalesOrder.AuthorizationCode = sapBusinessOneCreateSalesOrderTask.AuthorizationCode; }
                    if (sapBusinessOneCreateSalesOrderTask.BlanketAgreementNumber.Length > 0) { sapBusinessOneSalesOrder.BlanketAgreementNumber = int.Parse(sapBusinessOneCreateSalesOrderTask.BlanketAgreementNumber); }
                    if (sapBusinessOneCreateSalesOrderTask.BlockDunning.Length > 0) { sapBusinessOneSalesOrder.BlockDunning = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.BlockDunning); }
                    if (sapBusinessOneCreateSalesOrderTask.Box1099.Length > 0) { sapBusinessOneSalesOrder.Box1099 = sapBusinessOneCreateSalesOrderTask.Box1099; }
                    if (sapBusinessOneCreateSalesOrderTask.BPChannelCode.Length > 0) { sapBusinessOneSalesOrder.BPChannelCode = sapBusinessOneCreateSalesOrderTask.BPChannelCode; }
                    if (sapBusinessOneCreateSalesOrderTask.BPChannelContact.Length > 0) { sapBusinessOneSalesOrder.BPChannelContact = int.Parse(sapBusinessOneCreateSalesOrderTask.BPChannelContact); }
                    if (sapBusinessOneCreateSalesOrderTask.BPL_IDAssignedToInvoice.Length > 0) { sapBusinessOneSalesOrder.BPL_IDAssignedToInvoice = int.Parse(sapBusinessOneCreateSalesOrderTask.BPL_IDAssignedToInvoice); }
                    if (sapBusinessOneCreateSalesOrderTask.CancelDate.Length > 0) { sapBusinessOneSalesOrder.CancelDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.CancelDate); }
                    // CardCode is one of the few header fields whose value is also written to the
                    // log. This lets a failed save be matched to the customer code that was sent.
                    if (sapBusinessOneCreateSalesOrderTask.CardCode.Length > 0) { log += "\r\nSetting card code to " + sapBusinessOneCreateSalesOrderTask.CardCode; sapBusinessOneSalesOrder.CardCode = sapBusinessOneCreateSalesOrderTask.CardCode; }
                    if (sapBusinessOneCreateSalesOrderTask.CardName.Length > 0) { sapBusinessOneSalesOrder.CardName = sapBusinessOneCreateSalesOrderTask.CardName; }
                    if (sapBusinessOneCreateSalesOrderTask.CashDiscountDateOffset.Length > 0) { sapBusinessOneSalesOrder.CashDiscountDateOffset = int.Parse(sapBusinessOneCreateSalesOrderTask.CashDiscountDateOffset); }
                    if (sapBusinessOneCreateSalesOrderTask.CentralBankIndicator.Length > 0) { sapBusinessOneSalesOrder.CentralBankIndicator = sapBusinessOneCreateSalesOrderTask.CentralBankIndicator; }
                    if (sapBusinessOneCreateSalesOrderTask.ClosingDate.Length > 0) { sapBusinessOneSalesOrder.ClosingDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.ClosingDate); }
                    if (sapBusinessOneCreateSalesOrderTask.ClosingOption.Length > 0) { sapBusinessOneSalesOrder.ClosingOption = (SAPbobsCOM.ClosingOptionEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ClosingOption); }
                    if (sapBusinessOneCreateSalesOrderTask.ClosingRemarks.Length > 0) { sapBusinessOneSalesOrder.ClosingRemarks = sapBusinessOneCreateSalesOrderTask.ClosingRemarks; }
                    if (sapBusinessOneCreateSalesOrderTask.Comments.Length > 0) { sapBusinessOneSalesOrder.Comments = sapBusinessOneCreateSalesOrderTask.Comments; }
                    if (sapBusinessOneCreateSalesOrderTask.Confirmed.Length > 0) { sapBusinessOneSalesOrder.Confirmed = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.Confirmed); }
                    if (sapBusinessOneCreateSalesOrderTask.ContactPersonCode.Length > 0) { sapBusinessOneSalesOrder.ContactPersonCode = int.Parse(sapBusinessOneCreateSalesOrderTask.ContactPersonCode); }
                    if (sapBusinessOneCreateSalesOrderTask.ControlAccount.Length > 0) { sapBusinessOneSalesOrder.ControlAccount = sapBusinessOneCreateSalesOrderTask.ControlAccount; }
                    if (sapBusinessOneCreateSalesOrderTask.CreateOnlineQuotation.Length > 0) { sapBusinessOneSalesOrder.CreateOnlineQuotation = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.CreateOnlineQuotation); }
                    if (sapBusinessOneCreateSalesOrderTask.DeferredTax.Length > 0) { sapBusinessOneSalesOrder.DeferredTax = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.DeferredTax); }
                    // double.Parse also follows the current culture. Under a culture that uses a
                    // comma as decimal separator, "12,5" gives 12.5, but under en-US "12,5" is
                    // read with the comma as a group separator and gives 125. So the decimal and
                    // group separators in the task's numbers must match the host's culture.
                    if (sapBusinessOneCreateSalesOrderTask.DiscountPercent.Length > 0) { sapBusinessOneSalesOrder.DiscountPercent = double.Parse(sapBusinessOneCreateSalesOrderTask.DiscountPercent); }
                    if (sapBusinessOneCreateSalesOrderTask.DocCurrency.Length > 0) { sapBusinessOneSalesOrder.DocCurrency = sapBusinessOneCreateSalesOrderTask.DocCurrency; }
                    // DocDate and DocDueDate are logged as the raw task strings before parsing. If
                    // DateTime.Parse throws, the log shows the text that failed just before the
                    // exception.
                    if (sapBusinessOneCreateSalesOrderTask.DocDate.Length > 0) { log += "\r\nSetting doc date to " + sapBusinessOneCreateSalesOrderTask.DocDate; sapBusinessOneSalesOrder.DocDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.DocDate); }
                    if (sapBusinessOneCreateSalesOrderTask.DocDueDate.Length > 0) { log += "\r\nSetting doc due date to " + sapBusinessOneCreateSalesOrderTask.DocDueDate; sapBusinessOneSalesOrder.DocDueDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.DocDueDate); }
                    // DocNum is only assigned when the task supplies it. An empty string leaves
                    // the number to whatever default the Documents object holds.
                    if (sapBusinessOneCreateSalesOrderTask.DocNum.Length > 0) { sapBusinessOneSalesOrder.DocNum = int.Parse(sapBusinessOneCreateSalesOrderTask.DocNum); }
                    // DocObjectCode is cast to the same BoObjectTypes enum that chose oOrders when
                    // the object was created above. A number here changes the property on the
                    // existing object; it does not create a different business object.
                    if (sapBusinessOneCreateSalesOrderTask.DocObjectCode.Length > 0) { sapBusinessOneSalesOrder.DocObjectCode = (SAPbobsCOM.BoObjectTypes)int.Parse(sapBusinessOneCreateSalesOrderTask.DocObjectCode); }
                    if (sapBusinessOneCreateSalesOrderTask.DocObjectCodeEx.Length > 0) { sapBusinessOneSalesOrder.DocObjectCodeEx = sapBusinessOneCreateSalesOrderTask.DocObjectCodeEx; }
                    if (sapBusinessOneCreateSalesOrderTask.DocRate.Length > 0) { sapBusinessOneSalesOrder.DocRate = double.Parse(sapBusinessOneCreateSalesOrderTask.DocRate); }
                    if (sapBusinessOneCreateSalesOrderTask.DocTime.Length > 0) { sapBusinessOneSalesOrder.DocTime = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.DocTime); }
                    if (sapBusinessOneCreateSalesOrderTask.DocTotal.Length > 0) { sapBusinessOneSalesOrder.DocTotal = double.Parse(sapBusinessOneCreateSalesOrderTask.DocTotal); }
                    // The task field DocTotalFC maps onto the property DocTotalFc. The two differ
                    // only in case.
                    if (sapBusinessOneCreateSalesOrderTask.DocTotalFC.Length > 0) { sapBusinessOneSalesOrder.DocTotalFc = double.Parse(sapBusinessOneCreateSalesOrderTask.DocTotalFC); }
                    // DocType is parsed as the numeric value of BoDocumentTypes, with the same
                    // unchecked cast as the other enum fields.
                    if (sapBusinessOneCreateSalesOrderTask.DocType.Length > 0) { sapBusinessOneSalesOrder.DocType = (SAPbobsCOM.BoDocumentTypes)int.Parse(sapBusinessOneCreateSalesOrderTask.DocType); }
                    if (sapBusinessOneCreateSalesOrderTask.DocumentDelivery.Length > 0) { sapBusinessOneSalesOrder.DocumentDelivery = (SAPbobsCOM.DocumentDeliveryTypeEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.DocumentDelivery); }
                    if (sapBusinessOneCreateSalesOrderTask.DocumentsOwner.Length > 0) { sapBusinessOneSalesOrder.DocumentsOwner = int.Parse(sapBusinessOneCreateSalesOrderTask.DocumentsOwner); }
                    if (sapBusinessOneCreateSalesOrderTask.DocumentSubType.Length > 0) { sapBusinessOneSalesOrder.DocumentSubType = (SAPbobsCOM.BoDocumentSubType)int.Parse(sapBusinessOneCreateSalesOrderTask.DocumentSubType); }
                    if (sapBusinessOneCreateSalesOrderTask.DownPayment.Length > 0) { sapBusinessOneSalesOrder.DownPayment = double.Parse(sapBusinessOneCreateSalesOrderTask.DownPayment); }
                    if (sapBusinessOneCreateSalesOrderTask.DownPaymentAmount.Length > 0) { sapBusinessOneSalesOrder.DownPaymentAmount = double.Parse(sapBusinessOneCreateSalesOrderTask.DownPaymentAmount); }
                    if (sapBusinessOneCreateSalesOrderTask.DownPaymentAmountFC.Length > 0) { sapBusinessOneSalesOrder.DownPaymentAmountFC = double.Parse(sapBusinessOneCreateSalesOrderTask.DownPaymentAmountFC); }
                    if (sapBusinessOneCreateSalesOrderTask.DownPaymentAmountSC.Length > 0) { sapBusinessOneSalesOrder.DownPaymentAmountSC = double.Parse(sapBusinessOneCreateSalesOrderTask.DownPaymentAmountSC); }
                    if (sapBusinessOneCreateSalesOrderTask.DownPaymentPercentage.Length > 0) { sapBusinessOneSalesOrder.DownPaymentPercentage = double.Parse(sapBusinessOneCreateSalesOrderTask.DownPaymentPercentage); }
                    if (sapBusinessOneCreateSalesOrderTask.DownPaymentStatus.Length > 0) { sapBusinessOneSalesOrder.DownPaymentStatus = (SAPbobsCOM.BoSoStatus)int.Parse(sapBusinessOneCreateSalesOrderTask.DownPaymentStatus); }
                    if (sapBusinessOneCreateSalesOrderTask.DownPaymentType.Length > 0) { sapBusinessOneSalesOrder.DownPaymentType = (SAPbobsCOM.DownPaymentTypeEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.DownPaymentType); }
                    if (sapBusinessOneCreateSalesOrderTask.EDocErrorCode.Length > 0) { sapBusinessOneSalesOrder.EDocErrorCode = sapBusinessOneCreateSalesOrderTask.EDocErrorCode; }
                    if (sapBusinessOneCreateSalesOrderTask.EDocErrorMessage.Length > 0) { sapBusinessOneSalesOrder.EDocErrorMessage = sapBusinessOneCreateSalesOrderTask.EDocErrorMessage; }
                    if (sapBusinessOneCreateSalesOrderTask.EDocExportFormat.Length > 0) { sapBusinessOneSalesOrder.EDocExportFormat = int.Parse(sapBusinessOneCreateSalesOrderTask.EDocExportFormat); }
                    if (sapBusinessOneCreateSalesOrderTask.EDocGenerationType.Length > 0) { sapBusinessOneSalesOrder.EDocGenerationType = (SAPbobsCOM.EDocGenerationTypeEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.EDocGenerationType); }
                    if (sapBusinessOneCreateSalesOrderTask.EDocNum.Length > 0) { sapBusinessOneSalesOrder.EDocNum = sapBusinessOneCreateSalesOrderTask.EDocNum; }
                    if (sapBusinessOneCreateSalesOrderTask.EDocSeries.Length > 0) { sapBusinessOneSalesOrder.EDocSeries = int.Parse(sapBusinessOneCreateSalesOrderTask.EDocSeries); }
                    if (sapBusinessOneCreateSalesOrderTask.EDocStatus.Length > 0) { sapBusinessOneSalesOrder.EDocStatus = (SAPbobsCOM.EDocStatusEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.EDocStatus); }
                    if (sapBusinessOneCreateSalesOrderTask.ElecCommStatus.Length > 0) { sapBusinessOneSalesOrder.ElecCommStatus = (SAPbobsCOM.ElecCommStatusEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ElecCommStatus); }
                    if (sapBusinessOneCreateSalesOrderTask.EndDeliveryDate.Length > 0) { sapBusinessOneSalesOrder.EndDeliveryDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.EndDeliveryDate); }
                    if (sapBusinessOneCreateSalesOrderTask.EndDeliveryTime.Length > 0) { sapBusinessOneSalesOrder.EndDeliveryTime = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.EndDeliveryTime); }
                    if (sapBusinessOneCreateSalesOrderTask.ETaxNumber.Length > 0) { sapBusinessOneSalesOrder.ETaxNumber = sapBusinessOneCreateSalesOrderTask.ETaxNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.ETaxWebSite.Length > 0) { sapBusinessOneSalesOrder.ETaxWebSite = int.Parse(sapBusinessOneCreateSalesOrderTask.ETaxWebSite); }
                    if (sapBusinessOneCreateSalesOrderTask.ExemptionValidityDateFrom.Length > 0) { sapBusinessOneSalesOrder.ExemptionValidityDateFrom = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.ExemptionValidityDateFrom); }
                    if (sapBusinessOneCreateSalesOrderTask.ExemptionValidityDateTo.Length > 0) { sapBusinessOneSalesOrder.ExemptionValidityDateTo = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.ExemptionValidityDateTo); }
                    if (sapBusinessOneCreateSalesOrderTask.ExternalCorrectedDocNum.Length > 0) { sapBusinessOneSalesOrder.ExternalCorrectedDocNum = sapBusinessOneCreateSalesOrderTask.ExternalCorrectedDocNum; }
                    if (sapBusinessOneCreateSalesOrderTask.ExtraDays.Length > 0) { sapBusinessOneSalesOrder.ExtraDays = int.Parse(sapBusinessOneCreateSalesOrderTask.ExtraDays); }
                    if (sapBusinessOneCreateSalesOrderTask.ExtraMonth.Length > 0) { sapBusinessOneSalesOrder.ExtraMonth = int.Parse(sapBusinessOneCreateSalesOrderTask.ExtraMonth); }
                    if (sapBusinessOneCreateSalesOrderTask.FederalTaxID.Length > 0) { sapBusinessOneSalesOrder.FederalTaxID = sapBusinessOneCreateSalesOrderTask.FederalTaxID; }
                    if (sapBusinessOneCreateSalesOrderTask.FiscalDocNum.Length > 0) { sapBusinessOneSalesOrder.FiscalDocNum = sapBusinessOneCreateSalesOrderTask.FiscalDocNum; }
                    if (sapBusinessOneCreateSalesOrderTask.FolioNumber.Length > 0) { sapBusinessOneSalesOrder.FolioNumber = int.Parse(sapBusinessOneCreateSalesOrderTask.FolioNumber); }
                    if (sapBusinessOneCreateSalesOrderTask.FolioNumberFrom.Length > 0) { sapBusinessOneSalesOrder.FolioNumberFrom = int.Parse(sapBusinessOneCreateSalesOrderTask.FolioNumberFrom); }
                    if (sapBusinessOneCreateSalesOrderTask.FolioNumberTo.Length > 0) { sapBusinessOneSalesOrder.FolioNumberTo = int.Parse(sapBusinessOneCreateSalesOrderTask.FolioNumberTo); }
                    if (sapBusinessOneCreateSalesOrderTask.FolioPrefixString.Length > 0) { sapBusinessOneSalesOrder.FolioPrefixString = sapBusinessOneCreateSalesOrderTask.FolioPrefixString; }
                    if (sapBusinessOneCreateSalesOrderTask.Form1099.Length > 0) { sapBusinessOneSalesOrder.Form1099 = int.Parse(sapBusinessOneCreateSalesOrderTask.Form1099); }
                    if (sapBusinessOneCreateSalesOrderTask.GroupHandWritten.Length > 0) { sapBusinessOneSalesOrder.GroupHandWritten = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.GroupHandWritten); }
                    if (sapBusinessOneCreateSalesOrderTask.GroupNumber.Length > 0) { sapBusinessOneSalesOrder.GroupNumber = int.Parse(sapBusinessOneCreateSalesOrderTask.GroupNumber); }
                    if (sapBusinessOneCreateSalesOrderTask.GroupSeries.Length > 0) { sapBusinessOneSalesOrder.GroupSeries = int.Parse(sapBusinessOneCreateSalesOrderTask.GroupSeries); }
                    if (sapBusinessOneCreateSalesOrderTask.GTSChecker.Length > 0) { sapBusinessOneSalesOrder.GTSChecker = int.Parse(sapBusinessOneCreateSalesOrderTask.GTSChecker); }
                    if (sapBusinessOneCreateSalesOrderTask.GTSPayee.Length > 0) { sapBusinessOneSalesOrder.GTSPayee = int.Parse(sapBusinessOneCreateSalesOrderTask.GTSPayee); }
                    if (sapBusinessOneCreateSalesOrderTask.HandWritten.Length > 0) { sapBusinessOneSalesOrder.HandWritten = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.HandWritten); }
                    if (sapBusinessOneCreateSalesOrderTask.ImportFileNum.Length > 0) { sapBusinessOneSalesOrder.ImportFileNum = int.Parse(sapBusinessOneCreateSalesOrderTask.ImportFileNum); }
                    if (sapBusinessOneCreateSalesOrderTask.Indicator.Length > 0) { sapBusinessOneSalesOrder.Indicator = sapBusinessOneCreateSalesOrderTask.Indicator; }
                    if (sapBusinessOneCreateSalesOrderTask.InsuranceOperation347.Length > 0) { sapBusinessOneSalesOrder.InsuranceOperation347 = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.InsuranceOperation347); }
                    if (sapBusinessOneCreateSalesOrderTask.InterimType.Length > 0) { sapBusinessOneSalesOrder.InterimType = (SAPbobsCOM.BoInterimDocTypes)int.Parse(sapBusinessOneCreateSalesOrderTask.InterimType); }
                    if (sapBusinessOneCreateSalesOrderTask.InternalCorrectedDocNum.Length > 0) { sapBusinessOneSalesOrder.InternalCorrectedDocNum = int.Parse(sapBusinessOneCreateSalesOrderTask.InternalCorrectedDocNum); }
                    if (sapBusinessOneCreateSalesOrderTask.IsAlteration.Length > 0) { sapBusinessOneSalesOrder.IsAlteration = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.IsAlteration); }
                    if (sapBusinessOneCreateSalesOrderTask.IsPayToBank.Length > 0) { sapBusinessOneSalesOrder.IsPayToBank = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.IsPayToBank); }
                    if (sapBusinessOneCreateSalesOrderTask.JournalMemo.Length > 0) { sapBusinessOneSalesOrder.JournalMemo = sapBusinessOneCreateSalesOrderTask.JournalMemo; }
                    if (sapBusinessOneCreateSalesOrderTask.LanguageCode.Length > 0) { sapBusinessOneSalesOrder.LanguageCode = int.Parse(sapBusinessOneCreateSalesOrderTask.LanguageCode); }
                    if (sapBusinessOneCreateSalesOrderTask.Letter.Length > 0) { sapBusinessOneSalesOrder.Letter = (SAPbobsCOM.FolioLetterEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.Letter); }
                    if (sapBusinessOneCreateSalesOrderTask.ManualNumber.Length > 0) { sapBusinessOneSalesOrder.ManualNumber = sapBusinessOneCreateSalesOrderTask.ManualNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.MaximumCashDiscount.Length > 0) { sapBusinessOneSalesOrder.MaximumCashDiscount = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.MaximumCashDiscount); }
                    if (sapBusinessOneCreateSalesOrderTask.NTSApproved.Length > 0) { sapBusinessOneSalesOrder.NTSApproved = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.NTSApproved); }
                    if (sapBusinessOneCreateSalesOrderTask.NTSApprovedNumber.Length > 0) { sapBusinessOneSalesOrder.NTSApprovedNumber = sapBusinessOneCreateSalesOrderTask.NTSApprovedNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.NumAtCard.Length > 0) { sapBusinessOneSalesOrder.NumAtCard = sapBusinessOneCreateSalesOrderTask.NumAtCard; }
                    // The task field NumberOfInstalments maps onto the property
                    // NumberOfInstallments, which is spelled with a double "l".
                    if (sapBusinessOneCreateSalesOrderTask.NumberOfInstalments.Length > 0) { sapBusinessOneSalesOrder.NumberOfInstallments = int.Parse(sapBusinessOneCreateSalesOrderTask.NumberOfInstalments); }
                    if (sapBusinessOneCreateSalesOrderTask.OpenForLandedCosts.Length > 0) { sapBusinessOneSalesOrder.OpenForLandedCosts = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.OpenForLandedCosts); }
                    if (sapBusinessOneCreateSalesOrderTask.OpeningRemarks.Length > 0) { sapBusinessOneSalesOrder.OpeningRemarks = sapBusinessOneCreateSalesOrderTask.OpeningRemarks; }
                    if (sapBusinessOneCreateSalesOrderTask.PartialSupply.Length > 0) { sapBusinessOneSalesOrder.PartialSupply = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.PartialSupply); }
                    if (sapBusinessOneCreateSalesOrderTask.PaymentBlock.Length > 0) { sapBusinessOneSalesOrder.PaymentBlock = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.PaymentBlock); }
                    if (sapBusinessOneCreateSalesOrderTask.PaymentBlockEntry.Length > 0) { sapBusinessOneSalesOrder.PaymentBlockEntry = int.Parse(sapBusinessOneCreateSalesOrderTask.PaymentBlockEntry); }
                    if (sapBusinessOneCreateSalesOrderTask.PaymentGroupCode.Length > 0) { sapBusinessOneSalesOrder.PaymentGroupCode = int.Parse(sapBusinessOneCreateSalesOrderTask.PaymentGroupCode); }
                    if (sapBusinessOneCreateSalesOrderTask.PaymentMethod.Length > 0) { sapBusinessOneSalesOrder.PaymentMethod = sapBusinessOneCreateSalesOrderTask.PaymentMethod; }
                    if (sapBusinessOneCreateSalesOrderTask.PaymentReference.Length > 0) { sapBusinessOneSalesOrder.PaymentReference = sapBusinessOneCreateSalesOrderTask.PaymentReference; }
                    if (sapBusinessOneCreateSalesOrderTask.PayToBankAccountNo.Length > 0) { sapBusinessOneSalesOrder.PayToBankAccountNo = sapBusinessOneCreateSalesOrderTask.PayToBankAccountNo; }
                    if (sapBusinessOneCreateSalesOrderTask.PayToBankBranch.Length > 0) { sapBusinessOneSalesOrder.PayToBankBranch = sapBusinessOneCreateSalesOrderTask.PayToBankBranch; }
                    if (sapBusinessOneCreateSalesOrderTask.PayToBankCode.Length > 0) { sapBusinessOneSalesOrder.PayToBankCode = sapBusinessOneCreateSalesOrderTask.PayToBankCode; }
                    if (sapBusinessOneCreateSalesOrderTask.PayToBankCountry.Length > 0) { sapBusinessOneSalesOrder.PayToBankCountry = sapBusinessOneCreateSalesOrderTask.PayToBankCountry; }
                    if (sapBusinessOneCreateSalesOrderTask.PayToCode.Length > 0) { sapBusinessOneSalesOrder.PayToCode = sapBusinessOneCreateSalesOrderTask.PayToCode; }
                    if (sapBusinessOneCreateSalesOrderTask.Pick.Length > 0) { sapBusinessOneSalesOrder.Pick = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.Pick); }
                    if (sapBusinessOneCreateSalesOrderTask.PickRemark.Length > 0) { sapBusinessOneSalesOrder.PickRemark = sapBusinessOneCreateSalesOrderTask.PickRemark; }
                    if (sapBusinessOneCreateSalesOrderTask.PointOfIssueCode.Length > 0) { sapBusinessOneSalesOrder.PointOfIssueCode = sapBusinessOneCreateSalesOrderTask.PointOfIssueCode; }
                    if (sapBusinessOneCreateSalesOrderTask.POSCashierNumber.Length > 0) { sapBusinessOneSalesOrder.POSCashierNumber = int.Parse(sapBusinessOneCreateSalesOrderTask.POSCashierNumber); }
                    if (sapBusinessOneCreateSalesOrderTask.POSDailySummaryNo.Length > 0) { sapBusinessOneSalesOrder.POSDailySummaryNo = int.Parse(sapBusinessOneCreateSalesOrderTask.POSDailySummaryNo); }
                    if (sapBusinessOneCreateSalesOrderTask.POSEquipmentNumber.Length > 0) { sapBusinessOneSalesOrder.POSEquipmentNumber = sapBusinessOneCreateSalesOrderTask.POSEquipmentNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.POSManufacturerSerialNumber.Length > 0) { sapBusinessOneSalesOrder.POSManufacturerSerialNumber = sapBusinessOneCreateSalesOrderTask.POSManufacturerSerialNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.POSReceiptNo.Length > 0) { sapBusinessOneSalesOrder.POSReceiptNo = int.Parse(sapBusinessOneCreateSalesOrderTask.POSReceiptNo); }
                    if (sapBusinessOneCreateSalesOrderTask.Printed.Length > 0) { sapBusinessOneSalesOrder.Printed = (SAPbobsCOM.PrintStatusEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.Printed); }
                    if (sapBusinessOneCreateSalesOrderTask.PrintSEPADirect.Length > 0) { sapBusinessOneSalesOrder.PrintSEPADirect = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.PrintSEPADirect); }
                    if (sapBusinessOneCreateSalesOrderTask.Project.Length > 0) { sapBusinessOneSalesOrder.Project = sapBusinessOneCreateSalesOrderTask.Project; }
                    if (sapBusinessOneCreateSalesOrderTask.Receiver.Length > 0) { sapBusinessOneSalesOrder.Receiver = int.Parse(sapBusinessOneCreateSalesOrderTask.Receiver); }
                    if (sapBusinessOneCreateSalesOrderTask.Reference1.Length > 0) { sapBusinessOneSalesOrder.Reference1 = sapBusinessOneCreateSalesOrderTask.Reference1; }
                    if (sapBusinessOneCreateSalesOrderTask.Reference2.Length > 0) { sapBusinessOneSalesOrder.Reference2 = sapBusinessOneCreateSalesOrderTask.Reference2; }
                    if (sapBusinessOneCreateSalesOrderTask.RelatedEntry.Length > 0) { sapBusinessOneSalesOrder.RelatedEntry = int.Parse(sapBusinessOneCreateSalesOrderTask.RelatedEntry); }
                    if (sapBusinessOneCreateSalesOrderTask.RelatedType.Length > 0) { sapBusinessOneSalesOrder.RelatedType = int.Parse(sapBusinessOneCreateSalesOrderTask.RelatedType); }
                    if (sapBusinessOneCreateSalesOrderTask.Releaser.Length > 0) { sapBusinessOneSalesOrder.Releaser = int.Parse(sapBusinessOneCreateSalesOrderTask.Releaser); }
                    if (sapBusinessOneCreateSalesOrderTask.RelevantToGTS.Length > 0) { sapBusinessOneSalesOrder.RelevantToGTS = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.RelevantToGTS); }
                    if (sapBusinessOneCreateSalesOrderTask.ReopenManuallyClosedOrCanceledDocument.Length > 0) { sapBusinessOneSalesOrder.ReopenManuallyClosedOrCanceledDocument = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ReopenManuallyClosedOrCanceledDocument); }
                    if (sapBusinessOneCreateSalesOrderTask.ReopenOriginalDocument.Length > 0) { sapBusinessOneSalesOrder.ReopenOriginalDocument = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ReopenOriginalDocument); }
                    if (sapBusinessOneCreateSalesOrderTask.ReqType.Length > 0) { sapBusinessOneSalesOrder.ReqType = int.Parse(sapBusinessOneCreateSalesOrderTask.ReqType); }
                    if (sapBusinessOneCreateSalesOrderTask.Requester.Length > 0) { sapBusinessOneSalesOrder.Requester = sapBusinessOneCreateSalesOrderTask.Requester; }
                    if (sapBusinessOneCreateSalesOrderTask.RequesterBranch.Length > 0) { sapBusinessOneSalesOrder.RequesterBranch = int.Parse(sapBusinessOneCreateSalesOrderTask.RequesterBranch); }
                    if (sapBusinessOneCreateSalesOrderTask.RequesterDepartment.Length > 0) { sapBusinessOneSalesOrder.RequesterDepartment = int.Parse(sapBusinessOneCreateSalesOrderTask.RequesterDepartment); }
                    if (sapBusinessOneCreateSalesOrderTask.RequesterEmail.Length > 0) { sapBusinessOneSalesOrder.RequesterEmail = sapBusinessOneCreateSalesOrderTask.RequesterEmail; }
                    if (sapBusinessOneCreateSalesOrderTask.RequesterName.Length > 0) { sapBusinessOneSalesOrder.RequesterName = sapBusinessOneCreateSalesOrderTask.RequesterName; }
                    // The task field RequiredDate is written to the property spelled RequriedDate.
                    // Keep this pairing in mind when searching for either name.
                    if (sapBusinessOneCreateSalesOrderTask.RequiredDate.Length > 0) { sapBusinessOneSalesOrder.RequriedDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.RequiredDate); }
                    if (sapBusinessOneCreateSalesOrderTask.ReserveInvoice.Length > 0) { sapBusinessOneSalesOrder.ReserveInvoice = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ReserveInvoice); }
                    if (sapBusinessOneCreateSalesOrderTask.ReuseDocumentNum.Length > 0) { sapBusinessOneSalesOrder.ReuseDocumentNum = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ReuseDocumentNum); }
                    if (sapBusinessOneCreateSalesOrderTask.ReuseNotaFiscalNum.Length > 0) { sapBusinessOneSalesOrder.ReuseNotaFiscalNum = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ReuseNotaFiscalNum); }
                    if (sapBusinessOneCreateSalesOrderTask.RevisionPo.Length > 0) { sapBusinessOneSalesOrder.RevisionPo = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.RevisionPo); }
                    if (sapBusinessOneCreateSalesOrderTask.Rounding.Length > 0) { sapBusinessOneSalesOrder.Rounding = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.Rounding); }
                    if (sapBusinessOneCreateSalesOrderTask.RoundingDiffAmount.Length > 0) { sapBusinessOneSalesOrder.RoundingDiffAmount = double.Parse(sapBusinessOneCreateSalesOrderTask.RoundingDiffAmount); }
                    if (sapBusinessOneCreateSalesOrderTask.SalesPersonCode.Length > 0) { sapBusinessOneSalesOrder.SalesPersonCode = int.Parse(sapBusinessOneCreateSalesOrderTask.SalesPersonCode); }
                    if (sapBusinessOneCreateSalesOrderTask.SendNotification.Length > 0) { sapBusinessOneSalesOrder.SendNotification = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.SendNotification); }
                    if (sapBusinessOneCreateSalesOrderTask.SequenceCode.Length > 0) { sapBusinessOneSalesOrder.SequenceCode = int.Parse(sapBusinessOneCreateSalesOrderTask.SequenceCode); }
                    if (sapBusinessOneCreateSalesOrderTask.SequenceModel.Length > 0) { sapBusinessOneSalesOrder.SequenceModel = sapBusinessOneCreateSalesOrderTask.SequenceModel; }
                    if (sapBusinessOneCreateSalesOrderTask.SequenceSerial.Length > 0) { sapBusinessOneSalesOrder.SequenceSerial = int.Parse(sapBusinessOneCreateSalesOrderTask.SequenceSerial); }
                    if (sapBusinessOneCreateSalesOrderTask.Series.Length > 0) { sapBusinessOneSalesOrder.Series = int.Parse(sapBusinessOneCreateSalesOrderTask.Series); }
                    if (sapBusinessOneCreateSalesOrderTask.SeriesString.Length > 0) { sapBusinessOneSalesOrder.SeriesString = sapBusinessOneCreateSalesOrderTask.SeriesString; }
                    if (sapBusinessOneCreateSalesOrderTask.ServiceGrossProfitPercent.Length > 0) { sapBusinessOneSalesOrder.ServiceGrossProfitPercent = double.Parse(sapBusinessOneCreateSalesOrderTask.ServiceGrossProfitPercent); }
                    if (sapBusinessOneCreateSalesOrderTask.ShipToCode.Length > 0) { sapBusinessOneSalesOrder.ShipToCode = sapBusinessOneCreateSalesOrderTask.ShipToCode; }
                    if (sapBusinessOneCreateSalesOrderTask.ShowSCN.Length > 0) { sapBusinessOneSalesOrder.ShowSCN = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.ShowSCN); }
                    if (sapBusinessOneCreateSalesOrderTask.SpecifiedClosingDate.Length > 0) { sapBusinessOneSalesOrder.SpecifiedClosingDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.SpecifiedClosingDate); }
                    if (sapBusinessOneCreateSalesOrderTask.StartDeliveryDate.Length > 0) { sapBusinessOneSalesOrder.StartDeliveryDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.StartDeliveryDate); }
                    if (sapBusinessOneCreateSalesOrderTask.StartDeliveryTime.Length > 0) { sapBusinessOneSalesOrder.StartDeliveryTime = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.StartDeliveryTime); }
                    if (sapBusinessOneCreateSalesOrderTask.StartFrom.Length > 0) { sapBusinessOneSalesOrder.StartFrom = (SAPbobsCOM.BoPayTermDueTypes)int.Parse(sapBusinessOneCreateSalesOrderTask.StartFrom); }
                    if (sapBusinessOneCreateSalesOrderTask.SubSeriesString.Length > 0) { sapBusinessOneSalesOrder.SubSeriesString = sapBusinessOneCreateSalesOrderTask.SubSeriesString; }
                    // The task field SummaryType is written to the property spelled SummeryType
                    // and cast to BoDocSummaryTypes.
                    if (sapBusinessOneCreateSalesOrderTask.SummaryType.Length > 0) { sapBusinessOneSalesOrder.SummeryType = (SAPbobsCOM.BoDocSummaryTypes)int.Parse(sapBusinessOneCreateSalesOrderTask.SummaryType); }
                    if (sapBusinessOneCreateSalesOrderTask.Supplier.Length > 0) { sapBusinessOneSalesOrder.Supplier = sapBusinessOneCreateSalesOrderTask.Supplier; }
                    if (sapBusinessOneCreateSalesOrderTask.TaxDate.Length > 0) { sapBusinessOneSalesOrder.TaxDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.TaxDate); }
                    if (sapBusinessOneCreateSalesOrderTask.TaxExemptionLetterNum.Length > 0) { sapBusinessOneSalesOrder.TaxExemptionLetterNum = sapBusinessOneCreateSalesOrderTask.TaxExemptionLetterNum; }
                    if (sapBusinessOneCreateSalesOrderTask.TrackingNumber.Length > 0) { sapBusinessOneSalesOrder.TrackingNumber = sapBusinessOneCreateSalesOrderTask.TrackingNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.TransportationCode.Length > 0) { sapBusinessOneSalesOrder.TransportationCode = int.Parse(sapBusinessOneCreateSalesOrderTask.TransportationCode); }
                    if (sapBusinessOneCreateSalesOrderTask.UseCorrectionVATGroup.Length > 0) { sapBusinessOneSalesOrder.UseCorrectionVATGroup = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.UseCorrectionVATGroup); }
                    if (sapBusinessOneCreateSalesOrderTask.UseShpdGoodsAct.Length > 0) { sapBusinessOneSalesOrder.UseShpdGoodsAct = (SAPbobsCOM.BoYesNoEnum)int.Parse(sapBusinessOneCreateSalesOrderTask.UseShpdGoodsAct); }
                    if (sapBusinessOneCreateSalesOrderTask.VatDate.Length > 0) { sapBusinessOneSalesOrder.VatDate = DateTime.Parse(sapBusinessOneCreateSalesOrderTask.VatDate); }
                    if (sapBusinessOneCreateSalesOrderTask.VatPercent.Length > 0) { sapBusinessOneSalesOrder.VatPercent = double.Parse(sapBusinessOneCreateSalesOrderTask.VatPercent); }
                    if (sapBusinessOneCreateSalesOrderTask.VehiclePlate.Length > 0) { sapBusinessOneSalesOrder.VehiclePlate = sapBusinessOneCreateSalesOrderTask.VehiclePlate; }
                    if (sapBusinessOneCreateSalesOrderTask.WareHouseUpdateType.Length > 0) { sapBusinessOneSalesOrder.WareHouseUpdateType = (SAPbobsCOM.BoDocWhsUpdateTypes)int.Parse(sapBusinessOneCreateSalesOrderTask.WareHouseUpdateType); }
                    // The address-extension fields go through the task's AddressExtension object.
                    // That object must be non-null, because the first .Length read here would
                    // otherwise throw and fail the task. Each target assignment goes through the
                    // Documents object's own AddressExtension.
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToAddress2.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToAddress2 = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToAddress2; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToAddress3.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToAddress3 = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToAddress3; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToAddressType.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToAddressType = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToAddressType; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToBlock.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToBlock = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToBlock; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToBuilding.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToBuilding = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToBuilding; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToCity.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToCity = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToCity; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToCountry.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToCountry = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToCountry; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToCounty.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToCounty = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToCounty; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToGlobalLocationNumber.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToGlobalLocationNumber = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToGlobalLocationNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToState.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToState = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToState; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToStreet.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToStreet = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToStreet; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToStreetNo.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToStreetNo = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToStreetNo; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToZipCode.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.BillToZipCode = sapBusinessOneCreateSalesOrderTask.AddressExtension.BillToZipCode; }
                    // The ship-to fields mirror the bill-to fields above one for one, with the
                    // same empty-string skip, so either side can be filled without the other.
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToAddress2.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToAddress2 = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToAddress2; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToAddress3.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToAddress3 = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToAddress3; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToAddressType.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToAddressType = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToAddressType; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToBlock.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToBlock = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToBlock; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToBuilding.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToBuilding = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToBuilding; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToCity.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToCity = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToCity; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToCountry.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToCountry = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToCountry; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToCounty.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToCounty = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToCounty; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToGlobalLocationNumber.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToGlobalLocationNumber = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToGlobalLocationNumber; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToState.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToState = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToState; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToStreet.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToStreet = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToStreet; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToStreetNo.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToStreetNo = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToStreetNo; }
                    if (sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToZipCode.Length > 0) { sapBusinessOneSalesOrder.AddressExtension.ShipToZipCode = sapBusinessOneCreateSalesOrderTask.AddressExtension.ShipToZipCode; }

                    // Document-level expenses are written row by row: the fields of item j go into
                    // the collection's current row, then Add opens the next row only if another
                    // item follows. With three expenses, Add runs after items 0 and 1 but not
                    // after item 2, so no empty row is left at the end. With zero expenses, the
                    // loop never runs and the collection is left as the object created it.
                    for (int j = 0; j < sapBusinessOneCreateSalesOrderTask.Expenses.Length; j++)
                    {
                        SalesOrderExpense expense = sapBusinessOneCreateSalesOrderTask.Expenses[j];

                        if (expense.BaseDocEntry.Length > 0) { sapBusinessOneSalesOrder.Expenses.BaseDocEntry = int.Parse(expense.BaseDocEntry); }
                        if (expense.BaseDocLine.Length > 0) { sapBusinessOneSalesOrder.Expenses.BaseDocLine = int.Parse(expense.BaseDocLine); }
                        if (expense.BaseDocType.Length > 0) { sapBusinessOneSalesOrder.Expenses.BaseDocType = int.Parse(expense.BaseDocType); }
                        if (expense.DeductibleTaxSum.Length > 0) { sapBusinessOneSalesOrder.Expenses.DeductibleTaxSum = double.Parse(expense.DeductibleTaxSum); }
                        if (expense.DistributionMethod.Length > 0) { sapBusinessOneSalesOrder.Expenses.DistributionMethod = (SAPbobsCOM.BoAdEpnsDistribMethods)int.Parse(expense.DistributionMethod); }
                        if (expense.DistributionRule.Length > 0) { sapBusinessOneSalesOrder.Expenses.DistributionRule = expense.DistributionRule; }
                        if (expense.DistributionRule2.Length > 0) { sapBusinessOneSalesOrder.Expenses.DistributionRule2 = expense.DistributionRule2; }
                        if (expense.DistributionRule3.Length > 0) { sapBusinessOneSalesOrder.Expenses.DistributionRule3 = expense.DistributionRule3; }
                        if (expense.DistributionRule4.Length > 0) { sapBusinessOneSalesOrder.Expenses.DistributionRule4 = expense.DistributionRule4; }
                        if (expense.DistributionRule5.Length > 0) { sapBusinessOneSalesOrder.Expenses.DistributionRule5 = expense.DistributionRule5; }
                        if (expense.ExpenseCode.Length > 0) { sapBusinessOneSalesOrder.Expenses.ExpenseCode = int.Parse(expense.ExpenseCode); }
                        if (expense.LastPurchasePrice.Length > 0) { sapBusinessOneSalesOrder.Expenses.LastPurchasePrice = (SAPbobsCOM.BoYesNoEnum)int.Parse(expense.LastPurchasePrice); }
                        if (expense.LineTotal.Length > 0) { sapBusinessOneSalesOrder.Expenses.LineTotal = double.Parse(expense.LineTotal); }
                        if (expense.Project.Length > 0) { sapBusinessOneSalesOrder.Expenses.Project = expense.Project; }
                        if (expense.Remarks.Length > 0) { sapBusinessOneSalesOrder.Expenses.Remarks = expense.Remarks; }
                        if (expense.Stock.Length > 0) { sapBusinessOneSalesOrder.Expenses.Stock = (SAPbobsCOM.BoYesNoEnum)int.Parse(expense.Stock); }
                        if (expense.TaxCode.Length > 0) { sapBusinessOneSalesOrder.Expenses.TaxCode = expense.TaxCode; }
                        if (expense.TaxSum.Length > 0) { sapBusinessOneSalesOrder.Expenses.TaxSum = double.Parse(expense.TaxSum); }
                        if (expense.VatGroup.Length > 0) { sapBusinessOneSalesOrder.Expenses.VatGroup = expense.VatGroup; }
                        if (expense.WTLiable.Length > 0) { sapBusinessOneSalesOrder.Expenses.WTLiable = (SAPbobsCOM.BoYesNoEnum)int.Parse(expense.WTLiable); }

                        // User fields are addressed by their Key through Fields.Item and given
                        // Value directly, with no empty-value skip and no type parsing. They are
                        // written to the current expense row, so they must be set before Add moves
                        // on. If Item rejects a key, the exception fails the whole task.
                        for (int k = 0; k < expense.UserFields.Length; k++)
                        {
                            UserField userField = expense.UserFields[k];
                            sapBusinessOneSalesOrder.Expenses.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                        }

                        // Add is skipped after the last item. Moving this call above the field
                        // assignments would shift every item's values into the following row.
                        if ((j + 1) < sapBusinessOneCreateSalesOrderTask.Expenses.Length)
                        {
                            sapBusinessOneSalesOrder.Expenses.Add();
                        }
                    }

                    // Lines use the same current-row pattern as expenses. Every sub-collection on
                    // a line is also filled while that line is the current row, so batches, bins,
                    // expenses, serials, tax jurisdictions, user fields and withholding rows
                    // attach to line j. For this reason all the nested loops sit before the
                    // Lines.Add call at the end of this loop body.
                    for (int j = 0; j < sapBusinessOneCreateSalesOrderTask.Lines.Length; j++)
                    {
                        // "Adding line" is appended once per line, so the count of these entries
                        // in the log shows how many lines were started before a failure.
                        log += "\r\nAdding line";
                        SalesOrderLine line = sapBusinessOneCreateSalesOrderTask.Lines[j];

                        // Line fields follow the header rule: empty strings are skipped, null
                        // strings throw, and numbers, dates and enum codes are parsed with the
                        // current culture before assignment to the current line row.
                        if (line.AccountCode.Length > 0) { sapBusinessOneSalesOrder.Lines.AccountCode = line.AccountCode; }
                        if (line.ActualBaseEntry.Length > 0) { sapBusinessOneSalesOrder.Lines.ActualBaseEntry = int.Parse(line.ActualBaseEntry); }
                        if (line.ActualBaseLine.Length > 0) { sapBusinessOneSalesOrder.Lines.ActualBaseLine = int.Parse(line.ActualBaseLine); }
                        if (line.ActualDeliveryDate.Length > 0) { sapBusinessOneSalesOrder.Lines.ActualDeliveryDate = DateTime.Parse(line.ActualDeliveryDate); }
                        if (line.Address.Length > 0) { sapBusinessOneSalesOrder.Lines.Address = line.Address; }
                        if (line.AgreementNo.Length > 0) { sapBusinessOneSalesOrder.Lines.AgreementNo = int.Parse(line.AgreementNo); }
                        if (line.AgreementRowNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.AgreementRowNumber = int.Parse(line.AgreementRowNumber); }
                        if (line.BackOrder.Length > 0) { sapBusinessOneSalesOrder.Lines.BackOrder = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.BackOrder); }
                        if (line.BarCode.Length > 0) { sapBusinessOneSalesOrder.Lines.BarCode = line.BarCode; }
                        if (line.BaseEntry.Length > 0) { sapBusinessOneSalesOrder.Lines.BaseEntry = int.Parse(line.BaseEntry); }
                        if (line.BaseLine.Length > 0) { sapBusinessOneSalesOrder.Lines.BaseLine = int.Parse(line.BaseLine); }
                        if (line.BaseType.Length > 0) { sapBusinessOneSalesOrder.Lines.BaseType = int.Parse(line.BaseType); }
                        if (line.CFOPCode.Length > 0) { sapBusinessOneSalesOrder.Lines.CFOPCode = line.CFOPCode; }
                        if (line.ChangeAssemlyBoMWarehouse.Length > 0) { sapBusinessOneSalesOrder.Lines.ChangeAssemlyBoMWarehouse = line.ChangeAssemlyBoMWarehouse; }
                        if (line.ChangeInventoryQuantityIndependently.Length > 0) { sapBusinessOneSalesOrder.Lines.ChangeInventoryQuantityIndependently = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.ChangeInventoryQuantityIndependently); }
                        if (line.COGSAccountCode.Length > 0) { sapBusinessOneSalesOrder.Lines.COGSAccountCode = line.COGSAccountCode; }
                        if (line.COGSCostingCode.Length > 0) { sapBusinessOneSalesOrder.Lines.COGSCostingCode = line.COGSCostingCode; }
                        if (line.COGSCostingCode2.Length > 0) { sapBusinessOneSalesOrder.Lines.COGSCostingCode2 = line.COGSCostingCode2; }
                        if (line.COGSCostingCode3.Length > 0) { sapBusinessOneSalesOrder.Lines.COGSCostingCode3 = line.COGSCostingCode3; }
                        if (line.COGSCostingCode4.Length > 0) { sapBusinessOneSalesOrder.Lines.COGSCostingCode4 = line.COGSCostingCode4; }
                        if (line.COGSCostingCode5.Length > 0) { sapBusinessOneSalesOrder.Lines.COGSCostingCode5 = line.COGSCostingCode5; }
                        // The task field CommissionPercent is written to the property spelled
                        // CommisionPercent.
                        if (line.CommissionPercent.Length > 0) { sapBusinessOneSalesOrder.Lines.CommisionPercent = double.Parse(line.CommissionPercent); }
                        if (line.ConsiderQuantity.Length > 0) { sapBusinessOneSalesOrder.Lines.ConsiderQuantity = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.ConsiderQuantity); }
                        if (line.ConsumerSalesForecast.Length > 0) { sapBusinessOneSalesOrder.Lines.ConsumerSalesForecast = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.ConsumerSalesForecast); }
                        if (line.CorrectionInvoiceItem.Length > 0) { sapBusinessOneSalesOrder.Lines.CorrectionInvoiceItem = (SAPbobsCOM.BoCorInvItemStatus)int.Parse(line.CorrectionInvoiceItem); }
                        if (line.CorrInvAmountToDiffAcct.Length > 0) { sapBusinessOneSalesOrder.Lines.CorrInvAmountToDiffAcct = double.Parse(line.CorrInvAmountToDiffAcct); }
                        if (line.CorrInvAmountToStock.Length > 0) { sapBusinessOneSalesOrder.Lines.CorrInvAmountToStock = double.Parse(line.CorrInvAmountToStock); }
                        if (line.CostingCode.Length > 0) { sapBusinessOneSalesOrder.Lines.CostingCode = line.CostingCode; }
                        if (line.CostingCode2.Length > 0) { sapBusinessOneSalesOrder.Lines.CostingCode2 = line.CostingCode2; }
                        if (line.CostingCode3.Length > 0) { sapBusinessOneSalesOrder.Lines.CostingCode3 = line.CostingCode3; }
                        if (line.CostingCode4.Length > 0) { sapBusinessOneSalesOrder.Lines.CostingCode4 = line.CostingCode4; }
                        if (line.CostingCode5.Length > 0) { sapBusinessOneSalesOrder.Lines.CostingCode5 = line.CostingCode5; }
                        if (line.CountryOrg.Length > 0) { sapBusinessOneSalesOrder.Lines.CountryOrg = line.CountryOrg; }
                        if (line.CreditOriginCode.Length > 0) { sapBusinessOneSalesOrder.Lines.CreditOriginCode = line.CreditOriginCode; }
                        if (line.CSTCode.Length > 0) { sapBusinessOneSalesOrder.Lines.CSTCode = line.CSTCode; }
                        if (line.CSTforCOFINS.Length > 0) { sapBusinessOneSalesOrder.Lines.CSTforCOFINS = line.CSTforCOFINS; }
                        if (line.CSTforIPI.Length > 0) { sapBusinessOneSalesOrder.Lines.CSTforIPI = line.CSTforIPI; }
                        if (line.CSTforPIS.Length > 0) { sapBusinessOneSalesOrder.Lines.CSTforPIS = line.CSTforPIS; }
                        if (line.Currency.Length > 0) { sapBusinessOneSalesOrder.Lines.Currency = line.Currency; }
                        if (line.DefectAndBreakup.Length > 0) { sapBusinessOneSalesOrder.Lines.DefectAndBreakup = double.Parse(line.DefectAndBreakup); }
                        if (line.DeferredTax.Length > 0) { sapBusinessOneSalesOrder.Lines.DeferredTax = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.DeferredTax); }
                        if (line.DiscountPercent.Length > 0) { sapBusinessOneSalesOrder.Lines.DiscountPercent = double.Parse(line.DiscountPercent); }
                        if (line.DistributeExpense.Length > 0) { sapBusinessOneSalesOrder.Lines.DistributeExpense = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.DistributeExpense); }
                        if (line.EnableReturnCost.Length > 0) { sapBusinessOneSalesOrder.Lines.EnableReturnCost = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.EnableReturnCost); }
                        if (line.ExciseAmount.Length > 0) { sapBusinessOneSalesOrder.Lines.ExciseAmount = double.Parse(line.ExciseAmount); }
                        if (line.ExLineNo.Length > 0) { sapBusinessOneSalesOrder.Lines.ExLineNo = line.ExLineNo; }
                        if (line.Factor1.Length > 0) { sapBusinessOneSalesOrder.Lines.Factor1 = double.Parse(line.Factor1); }
                        if (line.Factor2.Length > 0) { sapBusinessOneSalesOrder.Lines.Factor2 = double.Parse(line.Factor2); }
                        if (line.Factor3.Length > 0) { sapBusinessOneSalesOrder.Lines.Factor3 = double.Parse(line.Factor3); }
                        if (line.Factor4.Length > 0) { sapBusinessOneSalesOrder.Lines.Factor4 = double.Parse(line.Factor4); }
                        if (line.FreeOfChargeBP.Length > 0) { sapBusinessOneSalesOrder.Lines.FreeOfChargeBP = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.FreeOfChargeBP); }
                        if (line.FreeText.Length > 0) { sapBusinessOneSalesOrder.Lines.FreeText = line.FreeText; }
                        if (line.GrossBase.Length > 0) { sapBusinessOneSalesOrder.Lines.GrossBase = int.Parse(line.GrossBase); }
                        if (line.GrossBuyPrice.Length > 0) { sapBusinessOneSalesOrder.Lines.GrossBuyPrice = double.Parse(line.GrossBuyPrice); }
                        if (line.GrossProfitTotalBasePrice.Length > 0) { sapBusinessOneSalesOrder.Lines.GrossProfitTotalBasePrice = double.Parse(line.GrossProfitTotalBasePrice); }
                        if (line.Height1.Length > 0) { sapBusinessOneSalesOrder.Lines.Height1 = double.Parse(line.Height1); }
                        if (line.Height2.Length > 0) { sapBusinessOneSalesOrder.Lines.Height2 = double.Parse(line.Height2); }
                        // Height2Unit is set before Height1Unit here. The order only affects which
                        // parse error appears first when both values are bad, because the two
                        // properties are independent assignments.
                        if (line.Height2Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Height2Unit = int.Parse(line.Height2Unit); }
                        // The task field Height1Unit is written to the property spelled
                        // Hight1Unit.
                        if (line.Height1Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Hight1Unit = int.Parse(line.Height1Unit); }
                        if (line.Incoterms.Length > 0) { sapBusinessOneSalesOrder.Lines.Incoterms = int.Parse(line.Incoterms); }
                        if (line.InventoryQuantity.Length > 0) { sapBusinessOneSalesOrder.Lines.InventoryQuantity = double.Parse(line.InventoryQuantity); }
                        // ItemCode is logged before it is assigned. When several lines are sent,
                        // the log lists their item codes in line order.
                        if (line.ItemCode.Length > 0) { log += "\r\nSetting line item code to " + line.ItemCode; sapBusinessOneSalesOrder.Lines.ItemCode = line.ItemCode; }
                        if (line.ItemDescription.Length > 0) { sapBusinessOneSalesOrder.Lines.ItemDescription = line.ItemDescription; }
                        if (line.ItemDetails.Length > 0) { sapBusinessOneSalesOrder.Lines.ItemDetails = line.ItemDetails; }
                        // The task's Length1, Length2 and unit fields map onto the properties
                        // spelled Lengh1, Lengh1Unit, Lengh2 and Lengh2Unit.
                        if (line.Length1.Length > 0) { sapBusinessOneSalesOrder.Lines.Lengh1 = double.Parse(line.Length1); }
                        if (line.Length1Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Lengh1Unit = int.Parse(line.Length1Unit); }
                        if (line.Length2.Length > 0) { sapBusinessOneSalesOrder.Lines.Lengh2 = double.Parse(line.Length2); }
                        if (line.Length2Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Lengh2Unit = int.Parse(line.Length2Unit); }
                        if (line.LineStatus.Length > 0) { sapBusinessOneSalesOrder.Lines.LineStatus = (SAPbobsCOM.BoStatus)int.Parse(line.LineStatus); }
                        if (line.LineTotal.Length > 0) { sapBusinessOneSalesOrder.Lines.LineTotal = double.Parse(line.LineTotal); }
                        if (line.LineType.Length > 0) { sapBusinessOneSalesOrder.Lines.LineType = (SAPbobsCOM.BoDocLineType)int.Parse(line.LineType); }
                        if (line.LineVendor.Length > 0) { sapBusinessOneSalesOrder.Lines.LineVendor = line.LineVendor; }
                        if (line.LocationCode.Length > 0) { sapBusinessOneSalesOrder.Lines.LocationCode = int.Parse(line.LocationCode); }
                        if (line.MeasureUnit.Length > 0) { sapBusinessOneSalesOrder.Lines.MeasureUnit = line.MeasureUnit; }
                        if (line.NetTaxAmount.Length > 0) { sapBusinessOneSalesOrder.Lines.NetTaxAmount = double.Parse(line.NetTaxAmount); }
                        if (line.NetTaxAmountFC.Length > 0) { sapBusinessOneSalesOrder.Lines.NetTaxAmountFC = double.Parse(line.NetTaxAmountFC); }
                        if (line.PackageQuantity.Length > 0) { sapBusinessOneSalesOrder.Lines.PackageQuantity = double.Parse(line.PackageQuantity); }
                        if (line.ParentLineNum.Length > 0) { sapBusinessOneSalesOrder.Lines.ParentLineNum = int.Parse(line.ParentLineNum); }
                        if (line.PartialRetirement.Length > 0) { sapBusinessOneSalesOrder.Lines.PartialRetirement = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.PartialRetirement); }
                        if (line.Price.Length > 0) { sapBusinessOneSalesOrder.Lines.Price = double.Parse(line.Price); }
                        if (line.PriceAfterVAT.Length > 0) { sapBusinessOneSalesOrder.Lines.PriceAfterVAT = double.Parse(line.PriceAfterVAT); }
                        if (line.ProjectCode.Length > 0) { sapBusinessOneSalesOrder.Lines.ProjectCode = line.ProjectCode; }
                        // Quantity, Price and the other amount fields are parsed as double with
                        // the current culture, like the header amounts.
                        if (line.Quantity.Length > 0) { sapBusinessOneSalesOrder.Lines.Quantity = double.Parse(line.Quantity); }
                        if (line.Rate.Length > 0) { sapBusinessOneSalesOrder.Lines.Rate = double.Parse(line.Rate); }
                        if (line.RequiredDate.Length > 0) { sapBusinessOneSalesOrder.Lines.RequiredDate = DateTime.Parse(line.RequiredDate); }
                        if (line.RequiredQuantity.Length > 0) { sapBusinessOneSalesOrder.Lines.RequiredQuantity = double.Parse(line.RequiredQuantity); }
                        if (line.RetirementAPC.Length > 0) { sapBusinessOneSalesOrder.Lines.RetirementAPC = double.Parse(line.RetirementAPC); }
                        if (line.RetirementQuantity.Length > 0) { sapBusinessOneSalesOrder.Lines.RetirementQuantity = double.Parse(line.RetirementQuantity); }
                        if (line.ReturnCost.Length > 0) { sapBusinessOneSalesOrder.Lines.ReturnCost = double.Parse(line.ReturnCost); }
                        if (line.RowTotalFC.Length > 0) { sapBusinessOneSalesOrder.Lines.RowTotalFC = double.Parse(line.RowTotalFC); }
                        if (line.SalesPersonCode.Length > 0) { sapBusinessOneSalesOrder.Lines.SalesPersonCode = int.Parse(line.SalesPersonCode); }
                        if (line.SerialNum.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNum = line.SerialNum; }
                        if (line.ShipDate.Length > 0) { sapBusinessOneSalesOrder.Lines.ShipDate = DateTime.Parse(line.ShipDate); }
                        if (line.ShippingMethod.Length > 0) { sapBusinessOneSalesOrder.Lines.ShippingMethod = int.Parse(line.ShippingMethod); }
                        if (line.ShipToCode.Length > 0) { sapBusinessOneSalesOrder.Lines.ShipToCode = line.ShipToCode; }
                        if (line.ShipToDescription.Length > 0) { sapBusinessOneSalesOrder.Lines.ShipToDescription = line.ShipToDescription; }
                        if (line.Shortages.Length > 0) { sapBusinessOneSalesOrder.Lines.Shortages = double.Parse(line.Shortages); }
                        if (line.SupplierCatNum.Length > 0) { sapBusinessOneSalesOrder.Lines.SupplierCatNum = line.SupplierCatNum; }
                        if (line.Surpluses.Length > 0) { sapBusinessOneSalesOrder.Lines.Surpluses = double.Parse(line.Surpluses); }
                        if (line.SWW.Length > 0) { sapBusinessOneSalesOrder.Lines.SWW = line.SWW; }
                        if (line.TaxCode.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxCode = line.TaxCode; }
                        if (line.TaxLiable.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxLiable = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.TaxLiable); }
                        if (line.TaxOnly.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxOnly = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.TaxOnly); }
                        if (line.TaxPercentagePerRow.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxPercentagePerRow = double.Parse(line.TaxPercentagePerRow); }
                        if (line.TaxTotal.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxTotal = double.Parse(line.TaxTotal); }
                        if (line.TaxType.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxType = (SAPbobsCOM.BoTaxTypes)int.Parse(line.TaxType); }
                        if (line.ThirdParty.Length > 0) { sapBusinessOneSalesOrder.Lines.ThirdParty = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.ThirdParty); }
                        if (line.TransactionType.Length > 0) { sapBusinessOneSalesOrder.Lines.TransactionType = (SAPbobsCOM.BoTransactionTypeEnum)int.Parse(line.TransactionType); }
                        if (line.TransportMode.Length > 0) { sapBusinessOneSalesOrder.Lines.TransportMode = int.Parse(line.TransportMode); }
                        if (line.UnitPrice.Length > 0) { sapBusinessOneSalesOrder.Lines.UnitPrice = double.Parse(line.UnitPrice); }
                        // The task field UnitsOfMeasurement is written to the property spelled
                        // UnitsOfMeasurment, parsed as a double.
                        if (line.UnitsOfMeasurement.Length > 0) { sapBusinessOneSalesOrder.Lines.UnitsOfMeasurment = double.Parse(line.UnitsOfMeasurement); }
                        if (line.UoMEntry.Length > 0) { sapBusinessOneSalesOrder.Lines.UoMEntry = int.Parse(line.UoMEntry); }
                        if (line.Usage.Length > 0) { sapBusinessOneSalesOrder.Lines.Usage = line.Usage; }
                        if (line.UseBaseUnits.Length > 0) { sapBusinessOneSalesOrder.Lines.UseBaseUnits = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.UseBaseUnits); }
                        if (line.VatGroup.Length > 0) { sapBusinessOneSalesOrder.Lines.VatGroup = line.VatGroup; }
                        if (line.VendorNum.Length > 0) { sapBusinessOneSalesOrder.Lines.VendorNum = line.VendorNum; }
                        if (line.Volume.Length > 0) { sapBusinessOneSalesOrder.Lines.Volume = double.Parse(line.Volume); }
                        if (line.VolumeUnit.Length > 0) { sapBusinessOneSalesOrder.Lines.VolumeUnit = int.Parse(line.VolumeUnit); }
                        if (line.WarehouseCode.Length > 0) { sapBusinessOneSalesOrder.Lines.WarehouseCode = line.WarehouseCode; }
                        if (line.Weight1.Length > 0) { sapBusinessOneSalesOrder.Lines.Weight1 = double.Parse(line.Weight1); }
                        if (line.Weight1Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Weight1Unit = int.Parse(line.Weight1Unit); }
                        if (line.Weight2.Length > 0) { sapBusinessOneSalesOrder.Lines.Weight2 = double.Parse(line.Weight2); }
                        if (line.Weight2Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Weight2Unit = int.Parse(line.Weight2Unit); }
                        if (line.Width1.Length > 0) { sapBusinessOneSalesOrder.Lines.Width1 = double.Parse(line.Width1); }
                        if (line.Width1Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Width1Unit = int.Parse(line.Width1Unit); }
                        if (line.Width2.Length > 0) { sapBusinessOneSalesOrder.Lines.Width2 = double.Parse(line.Width2); }
                        if (line.Width2Unit.Length > 0) { sapBusinessOneSalesOrder.Lines.Width2Unit = int.Parse(line.Width2Unit); }
                        if (line.WithoutInventoryMovement.Length > 0) { sapBusinessOneSalesOrder.Lines.WithoutInventoryMovement = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.WithoutInventoryMovement); }
                        if (line.WTLiable.Length > 0) { sapBusinessOneSalesOrder.Lines.WTLiable = (SAPbobsCOM.BoYesNoEnum)int.Parse(line.WTLiable); }

                        // Batch rows belong to the line that is current now. The same current-row
                        // pattern applies one level down: fields go into the current batch row,
                        // user fields into that row, and Add is called only between batches. Two
                        // batches on one line give exactly one BatchNumbers.Add call.
                        for (int k = 0; k < line.BatchNumbers.Length; k++)
                        {
                            SalesOrderLineBatchNumber batchNumber = line.BatchNumbers[k];
                            // The task field AdmissionDate is written to the property spelled
                            // AddmisionDate, parsed with DateTime.Parse.
                            if (batchNumber.AdmissionDate.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.AddmisionDate = DateTime.Parse(batchNumber.AdmissionDate); }
                            if (batchNumber.BaseLineNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.BaseLineNumber = int.Parse(batchNumber.BaseLineNumber); }
                            if (batchNumber.BatchNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.BatchNumber = batchNumber.BatchNumber; }
                            if (batchNumber.ExpiryDate.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.ExpiryDate = DateTime.Parse(batchNumber.ExpiryDate); }
                            if (batchNumber.InternalSerialNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.InternalSerialNumber = batchNumber.InternalSerialNumber; }
                            if (batchNumber.Location.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.Location = batchNumber.Location; }
                            if (batchNumber.ManufacturerSerialNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.ManufacturerSerialNumber = batchNumber.ManufacturerSerialNumber; }
                            if (batchNumber.ManufacturingDate.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.ManufacturingDate = DateTime.Parse(batchNumber.ManufacturingDate); }
                            if (batchNumber.Notes.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.Notes = batchNumber.Notes; }
                            if (batchNumber.Quantity.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.Quantity = double.Parse(batchNumber.Quantity); }
                            if (batchNumber.TrackingNote.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.TrackingNote = int.Parse(batchNumber.TrackingNote); }
                            if (batchNumber.TrackingNoteLine.Length > 0) { sapBusinessOneSalesOrder.Lines.BatchNumbers.TrackingNoteLine = int.Parse(batchNumber.TrackingNoteLine); }

                            for (int l = 0; l < batchNumber.UserFields.Length; l++)
                            {
                                UserField userField = batchNumber.UserFields[l];
                                sapBusinessOneSalesOrder.Lines.BatchNumbers.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                            }

                            // Add runs only when another batch follows, so a line with one batch
                            // gets no extra empty batch row.
                            if ((k + 1) < line.BatchNumbers.Length)
                            {
                                sapBusinessOneSalesOrder.Lines.BatchNumbers.Add();
                            }
                        }

                        // Bin allocations for the current line are filled with the same pattern.
                        // This collection has no user fields, so each row carries only the five
                        // parsed values before Add moves to the next bin row.
                        for (int k = 0; k < line.BinAllocations.Length; k++)
                        {
                            SalesOrderLineBinAllocation binAllocation = line.BinAllocations[k];

                            if (binAllocation.AllowNegativeQuantity.Length > 0) { sapBusinessOneSalesOrder.Lines.BinAllocations.AllowNegativeQuantity = (SAPbobsCOM.BoYesNoEnum)int.Parse(binAllocation.AllowNegativeQuantity); }
                            if (binAllocation.BaseLineNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.BinAllocations.BaseLineNumber = int.Parse(binAllocation.BaseLineNumber); }
                            if (binAllocation.BinAbsEntry.Length > 0) { sapBusinessOneSalesOrder.Lines.BinAllocations.BinAbsEntry = int.Parse(binAllocation.BinAbsEntry); }
                            if (binAllocation.Quantity.Length > 0) { sapBusinessOneSalesOrder.Lines.BinAllocations.Quantity = double.Parse(binAllocation.Quantity); }
                            if (binAllocation.SerialAndBatchNumbersBaseLine.Length > 0) { sapBusinessOneSalesOrder.Lines.BinAllocations.SerialAndBatchNumbersBaseLine = int.Parse(binAllocation.SerialAndBatchNumbersBaseLine); }

                            if ((k + 1) < line.BinAllocations.Length)
                            {
                                sapBusinessOneSalesOrder.Lines.BinAllocations.Add();
                            }
                        }

                        // Line expenses reach three levels deep: document line, then the expense
                        // row, then the tax jurisdiction rows and user fields inside it. Inner
                        // rows must be completed before Lines.Expenses.Add, or they would attach
                        // to the following expense.
                        for (int k = 0; k < line.Expenses.Length; k++)
                        {
                            SalesOrderLineExpense lineExpense = line.Expenses[k];

                            if (lineExpense.BaseGroup.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.BaseGroup = int.Parse(lineExpense.BaseGroup); }
                            if (lineExpense.DistributionRule.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.DistributionRule = lineExpense.DistributionRule; }
                            if (lineExpense.DistributionRule2.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.DistributionRule2 = lineExpense.DistributionRule2; }
                            if (lineExpense.DistributionRule3.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.DistributionRule3 = lineExpense.DistributionRule3; }
                            if (lineExpense.DistributionRule4.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.DistributionRule4 = lineExpense.DistributionRule4; }
                            if (lineExpense.DistributionRule5.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.DistributionRule5 = lineExpense.DistributionRule5; }
                            // ExpenseCode and GroupCode are parsed as ints, and BaseGroup as the
                            // row's base group number, all under the same empty-string skip as
                            // every other field.
                            if (lineExpense.ExpenseCode.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.ExpenseCode = int.Parse(lineExpense.ExpenseCode); }
                            if (lineExpense.GroupCode.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.GroupCode = int.Parse(lineExpense.GroupCode); }
                            if (lineExpense.LineNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.LineNumber = int.Parse(lineExpense.LineNumber); }
                            if (lineExpense.LineTotal.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.LineTotal = double.Parse(lineExpense.LineTotal); }
                            if (lineExpense.Project.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.Project = lineExpense.Project; }
                            if (lineExpense.TaxCode.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.TaxCode = lineExpense.TaxCode; }
                            if (lineExpense.TaxSum.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.TaxSum = double.Parse(lineExpense.TaxSum); }
                            // TaxType is cast to BoAdEpnsTaxTypes from its numeric text, with no
                            // range check beyond the C# cast.
                            if (lineExpense.TaxType.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.TaxType = (SAPbobsCOM.BoAdEpnsTaxTypes)int.Parse(lineExpense.TaxType); }
                            if (lineExpense.VatGroup.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.VatGroup = lineExpense.VatGroup; }
                            if (lineExpense.WTLiable.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.WTLiable = (SAPbobsCOM.BoYesNoEnum)int.Parse(lineExpense.WTLiable); }

                            // These tax jurisdictions belong to the current expense of the current
                            // line. They are separate from the line's own TaxJurisdictions filled
                            // further down, even though both loops read the same
                            // SalesOrderLineTaxJurisdiction type.
                            for (int l = 0; l < lineExpense.TaxJurisdictions.Length; l++)
                            {
                                SalesOrderLineTaxJurisdiction taxJurisdiction = lineExpense.TaxJurisdictions[l];
                                if (taxJurisdiction.JurisdictionCode.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.TaxJurisdictions.JurisdictionCode = taxJurisdiction.JurisdictionCode; }
                                if (taxJurisdiction.JurisdictionType.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.TaxJurisdictions.JurisdictionType = int.Parse(taxJurisdiction.JurisdictionType); }
                                if (taxJurisdiction.LineNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.TaxJurisdictions.LineNumber = int.Parse(taxJurisdiction.LineNumber); }
                                if (taxJurisdiction.TaxAmount.Length > 0) { sapBusinessOneSalesOrder.Lines.Expenses.TaxJurisdictions.TaxAmount = double.Parse(taxJurisdiction.TaxAmount); }

                                // Each jurisdiction's user fields go into the current jurisdiction
                                // row, before the row is closed by the Add below.
                                for (int m = 0; m < taxJurisdiction.UserFields.Length; m++)
                                {
                                    UserField userField = taxJurisdiction.UserFields[m];
                                    sapBusinessOneSalesOrder.Lines.Expenses.TaxJurisdictions.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                                }

                                // One jurisdiction gives no TaxJurisdictions.Add call; n
                                // jurisdictions give n − 1.
                                if ((l + 1) < lineExpense.TaxJurisdictions.Length)
                                {
                                    sapBusinessOneSalesOrder.Lines.Expenses.TaxJurisdictions.Add();
                                }
                            }

                            // These user fields are set after the jurisdiction loop but still on
                            // the current expense row, because Expenses.Add has not run yet.
                            for (int l = 0; l < lineExpense.UserFields.Length; l++)
                            {
                                UserField userField = lineExpense.UserFields[l];
                                sapBusinessOneSalesOrder.Lines.Expenses.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                            }

                            // Closing the expense row last keeps its jurisdictions and user fields
                            // attached to it. Moving this earlier would put them on the next
                            // expense.
                            if ((k + 1) < line.Expenses.Length)
                            {
                                sapBusinessOneSalesOrder.Lines.Expenses.Add();
                            }
                        }

                        // Serial number rows for the current line follow the same pattern. Each
                        // row's user fields are written before Add opens the next serial row.
                        for (int k = 0; k < line.SerialNumbers.Length; k++)
                        {
                            SalesOrderLineSerialNumber serialNumber = line.SerialNumbers[k];

                            if (serialNumber.BaseLineNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.BaseLineNumber = int.Parse(serialNumber.BaseLineNumber); }
                            if (serialNumber.BatchID.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.BatchID = serialNumber.BatchID; }
                            if (serialNumber.ExpiryDate.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.ExpiryDate = DateTime.Parse(serialNumber.ExpiryDate); }
                            if (serialNumber.InternalSerialNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.InternalSerialNumber = serialNumber.InternalSerialNumber; }
                            if (serialNumber.Location.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.Location = serialNumber.Location; }
                            if (serialNumber.ManufactureDate.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.ManufactureDate = DateTime.Parse(serialNumber.ManufactureDate); }
                            if (serialNumber.ManufacturerSerialNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.ManufacturerSerialNumber = serialNumber.ManufacturerSerialNumber; }
                            if (serialNumber.Notes.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.Notes = serialNumber.Notes; }
                            if (serialNumber.Quantity.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.Quantity = double.Parse(serialNumber.Quantity); }
                            if (serialNumber.ReceptionDate.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.ReceptionDate = DateTime.Parse(serialNumber.ReceptionDate); }
                            // SystemSerialNumber is parsed as an int, unlike InternalSerialNumber
                            // and ManufacturerSerialNumber, which are passed on as strings.
                            if (serialNumber.SystemSerialNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.SystemSerialNumber = int.Parse(serialNumber.SystemSerialNumber); }
                            if (serialNumber.TrackingNote.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.TrackingNote = int.Parse(serialNumber.TrackingNote); }
                            if (serialNumber.TrackingNoteLine.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.TrackingNoteLine = int.Parse(serialNumber.TrackingNoteLine); }
                            if (serialNumber.WarrantyEnd.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.WarrantyEnd = DateTime.Parse(serialNumber.WarrantyEnd); }
                            if (serialNumber.WarrantyStart.Length > 0) { sapBusinessOneSalesOrder.Lines.SerialNumbers.WarrantyStart = DateTime.Parse(serialNumber.WarrantyStart); }

                            for (int l = 0; l < serialNumber.UserFields.Length; l++)
                            {
                                UserField userField = serialNumber.UserFields[l];
                                sapBusinessOneSalesOrder.Lines.SerialNumbers.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                            }

                            if ((k + 1) < line.SerialNumbers.Length)
                            {
                                sapBusinessOneSalesOrder.Lines.SerialNumbers.Add();
                            }
                        }

                        // The line's own tax jurisdictions, filled with the same fields and
                        // pattern as those under line expenses but on Lines.TaxJurisdictions.
                        for (int k = 0; k < line.TaxJurisdictions.Length; k++)
                        {
                            SalesOrderLineTaxJurisdiction taxJurisdiction = line.TaxJurisdictions[k];
                            if (taxJurisdiction.JurisdictionCode.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxJurisdictions.JurisdictionCode = taxJurisdiction.JurisdictionCode; }
                            if (taxJurisdiction.JurisdictionType.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxJurisdictions.JurisdictionType = int.Parse(taxJurisdiction.JurisdictionType); }
                            if (taxJurisdiction.LineNumber.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxJurisdictions.LineNumber = int.Parse(taxJurisdiction.LineNumber); }
                            if (taxJurisdiction.TaxAmount.Length > 0) { sapBusinessOneSalesOrder.Lines.TaxJurisdictions.TaxAmount = double.Parse(taxJurisdiction.TaxAmount); }

                            for (int m = 0; m < taxJurisdiction.UserFields.Length; m++)
                            {
                                UserField userField = taxJurisdiction.UserFields[m];
                                sapBusinessOneSalesOrder.Lines.TaxJurisdictions.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                            }

                            if ((k + 1) < line.TaxJurisdictions.Length)
                            {
                                sapBusinessOneSalesOrder.Lines.TaxJurisdictions.Add();
                            }
                        }

                        // Line user fields form a single set per line, so there is no Add here.
                        // They land on line j because Lines.Add has not yet been called.
                        for (int k = 0; k < line.UserFields.Length; k++)
                        {
                            UserField userField = line.UserFields[k];
                            sapBusinessOneSalesOrder.Lines.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                        }

                        // Withholding tax rows for the current line. Amounts are parsed as
                        // doubles, codes are copied as strings, and each row's user fields are
                        // written before Add opens the next row.
                        for (int k = 0; k < line.WithholdingTaxLines.Length; k++)
                        {
                            SalesOrderLineWithholdingTaxLine withholdingTaxLine = line.WithholdingTaxLines[k];
                            if (withholdingTaxLine.BaseDocEntry.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.BaseDocEntry = int.Parse(withholdingTaxLine.BaseDocEntry); }
                            if (withholdingTaxLine.BaseDocLine.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.BaseDocLine = int.Parse(withholdingTaxLine.BaseDocLine); }
                            if (withholdingTaxLine.BaseDocType.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.BaseDocType = int.Parse(withholdingTaxLine.BaseDocType); }
                            if (withholdingTaxLine.CSTCodeIncoming.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.CSTCodeIncoming = withholdingTaxLine.CSTCodeIncoming; }
                            if (withholdingTaxLine.CSTCodeOutgoing.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.CSTCodeOutgoing = withholdingTaxLine.CSTCodeOutgoing; }
                            if (withholdingTaxLine.TaxableAmount.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.TaxableAmount = double.Parse(withholdingTaxLine.TaxableAmount); }
                            if (withholdingTaxLine.TaxableAmountFC.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.TaxableAmountFC = double.Parse(withholdingTaxLine.TaxableAmountFC); }
                            if (withholdingTaxLine.TaxableAmountinSys.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.TaxableAmountinSys = double.Parse(withholdingTaxLine.TaxableAmountinSys); }
                            if (withholdingTaxLine.WTAmount.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.WTAmount = double.Parse(withholdingTaxLine.WTAmount); }
                            if (withholdingTaxLine.WTAmountFC.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.WTAmountFC = double.Parse(withholdingTaxLine.WTAmountFC); }
                            if (withholdingTaxLine.WTAmountSys.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.WTAmountSys = double.Parse(withholdingTaxLine.WTAmountSys); }
                            if (withholdingTaxLine.WTCode.Length > 0) { sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.WTCode = withholdingTaxLine.WTCode; }

                            for (int l = 0; l < withholdingTaxLine.UserFields.Length; l++)
                            {
                                UserField userField = withholdingTaxLine.UserFields[l];
                                sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                            }

                            if ((k + 1) < line.WithholdingTaxLines.Length)
                            {
                                sapBusinessOneSalesOrder.Lines.WithholdingTaxLines.Add();
                            }
                        }

                        // This must stay after every nested loop above. Calling Lines.Add earlier
                        // would make the next line current, and the remaining sub-rows would be
                        // attached to it instead of line j. With two lines, Add runs once, after
                        // the first line's sub-rows are complete.
                        if ((j + 1) < sapBusinessOneCreateSalesOrderTask.Lines.Length)
                        {
                            sapBusinessOneSalesOrder.Lines.Add();
                        }
                    }

                    // Packages repeat the pattern with one nested level: each package's items and
                    // user fields are written while that package is current, and Packages.Add runs
                    // only between packages.
                    for (int j = 0; j < sapBusinessOneCreateSalesOrderTask.Packages.Length; j++)
                    {
                        SalesOrderPackage package = sapBusinessOneCreateSalesOrderTask.Packages[j];

                        if (package.Number.Length > 0) { sapBusinessOneSalesOrder.Packages.Number = int.Parse(package.Number); }
                        if (package.Type.Length > 0) { sapBusinessOneSalesOrder.Packages.Type = package.Type; }
                        if (package.Units.Length > 0) { sapBusinessOneSalesOrder.Packages.Units = int.Parse(package.Units); }

                        // Items are added inside the current package only. Their Add is called
                        // between items, so a package with one item gets no empty trailing item
                        // row.
                        for (int k = 0; k < package.Items.Length; k++)
                        {
                            SalesOrderPackageItem item = package.Items[k];
                            if (item.ItemCode.Length > 0) { sapBusinessOneSalesOrder.Packages.Items.ItemCode = item.ItemCode; }
                            if (item.Quantity.Length > 0) { sapBusinessOneSalesOrder.Packages.Items.Quantity = double.Parse(item.Quantity); }
                            if (item.UnitsOfMeasurement.Length > 0) { sapBusinessOneSalesOrder.Packages.Items.UnitsOfMeasurement = double.Parse(item.UnitsOfMeasurement); }
                            if (item.UoMEntry.Length > 0) { sapBusinessOneSalesOrder.Packages.Items.UoMEntry = int.Parse(item.UoMEntry); }

                            for (int l = 0; l < item.UserFields.Length; l++)
                            {
                                UserField userField = item.UserFields[l];
                                sapBusinessOneSalesOrder.Packages.Items.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                            }

                            if ((k + 1) < package.Items.Length)
                            {
                                sapBusinessOneSalesOrder.Packages.Items.Add();
                            }
                        }

                        // Package-level user fields have no Add, because they belong to the
                        // current package row and are written before Packages.Add moves on.
                        for (int k = 0; k < package.UserFields.Length; k++)
                        {
                            UserField userField = package.UserFields[k];
                            sapBusinessOneSalesOrder.Packages.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                        }

                        if ((j + 1) < sapBusinessOneCreateSalesOrderTask.Packages.Length)
                        {
                            sapBusinessOneSalesOrder.Packages.Add();
                        }
                    }

                    // Special lines carry text placed after a given line number. AfterLineNumber
                    // is parsed as an int and used as given, without being checked against the
                    // number of lines sent above.
                    for (int j = 0; j < sapBusinessOneCreateSalesOrderTask.SpecialLines.Length; j++)
                    {
                        SalesOrderSpecialLine specialLine = sapBusinessOneCreateSalesOrderTask.SpecialLines[j];

                        if (specialLine.AfterLineNumber.Length > 0) { sapBusinessOneSalesOrder.SpecialLines.AfterLineNumber = int.Parse(specialLine.AfterLineNumber); }
                        if (specialLine.LineText.Length > 0) { sapBusinessOneSalesOrder.SpecialLines.LineText = specialLine.LineText; }
                        if (specialLine.LineType.Length > 0) { sapBusinessOneSalesOrder.SpecialLines.LineType = (SAPbobsCOM.BoDocSpecialLineType)int.Parse(specialLine.LineType); }

                        if ((j + 1) < sapBusinessOneCreateSalesOrderTask.SpecialLines.Length)
                        {
                            sapBusinessOneSalesOrder.SpecialLines.Add();
                        }
                    }
                    // Document-level user fields are a single set, so there is no Add. Each key is
                    // looked up through Fields.Item, and its Value is assigned unparsed.
                    for (int j = 0; j < sapBusinessOneCreateSalesOrderTask.UserFields.Length; j++)
                    {
                        UserField userField = sapBusinessOneCreateSalesOrderTask.UserFields[j];
                        sapBusinessOneSalesOrder.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                    }

                    // Document-level withholding tax data uses the same current-row pattern as the
                    // line-level withholding rows, with its own user fields per row.
                    for (int j = 0; j < sapBusinessOneCreateSalesOrderTask.WithholdingTaxDatas.Length; j++)
                    {
                        SalesOrderWithholdingTaxData withholdingTaxData = sapBusinessOneCreateSalesOrderTask.WithholdingTaxDatas[j];
                        if (withholdingTaxData.BaseDocEntry.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.BaseDocEntry = int.Parse(withholdingTaxData.BaseDocEntry); }
                        if (withholdingTaxData.BaseDocLine.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.BaseDocLine = int.Parse(withholdingTaxData.BaseDocLine); }
                        if (withholdingTaxData.BaseDocType.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.BaseDocType = int.Parse(withholdingTaxData.BaseDocType); }
                        if (withholdingTaxData.TaxableAmount.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.TaxableAmount = double.Parse(withholdingTaxData.TaxableAmount); }
                        if (withholdingTaxData.TaxableAmountFC.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.TaxableAmountFC = double.Parse(withholdingTaxData.TaxableAmountFC); }
                        if (withholdingTaxData.TaxableAmountinSys.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.TaxableAmountinSys = double.Parse(withholdingTaxData.TaxableAmountinSys); }
                        if (withholdingTaxData.WTAmount.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.WTAmount = double.Parse(withholdingTaxData.WTAmount); }
                        if (withholdingTaxData.WTAmountFC.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.WTAmountFC = double.Parse(withholdingTaxData.WTAmountFC); }
                        if (withholdingTaxData.WTAmountSys.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.WTAmountSys = double.Parse(withholdingTaxData.WTAmountSys); }
                        if (withholdingTaxData.WTCode.Length > 0) { sapBusinessOneSalesOrder.WithholdingTaxData.WTCode = withholdingTaxData.WTCode; }

                        for (int k = 0; k < withholdingTaxData.UserFields.Length; k++)
                        {
                            UserField userField = withholdingTaxData.UserFields[k];
                            sapBusinessOneSalesOrder.WithholdingTaxData.UserFields.Fields.Item(userField.Key).Value = userField.Value;
                        }

                        if ((j + 1) < sapBusinessOneCreateSalesOrderTask.WithholdingTaxDatas.Length)
                        {
                            sapBusinessOneSalesOrder.WithholdingTaxData.Add();
                        }
                    }

                    log += "\r\nSaving sales order";
                    // Add is the only call that saves the order. A nonzero return is treated as
                    // failure and turned into an exception. Every parse and assignment above only
                    // changes the in-memory object.
                    if (sapBusinessOneSalesOrder.Add() != 0)
                    {
                        // The error code and description are read as the first calls on company
                        // after the failed Add, so they describe that save failure.
                        int errorCode = company.GetLastErrorCode();
                        string errorDescription = company.GetLastErrorDescription();

                        log += "\r\nDisconnecting";
                        // Disconnect is called here before the throw; the catch block disconnects
                        // again, which leaves a closed connection as it is.
                        company.Disconnect();
                        log += "\r\nDisconnected";

                        // The thrown message has the same "<code>: <description>" form as a
                        // connect failure. The catch block stores it as the task's error and
                        // appends it to the log.
                        throw new Exception(errorCode + ": " + errorDescription);
                    }

                    log += "\r\nDisconnecting";
                    // The success path disconnects explicitly. This leaves the catch block as the
                    // only other place a connection can be closed.
                    company.Disconnect();
                    log += "\r\nDisconnected";
                }
                catch (Exception exception)
                {
                    // exception.ToString includes the type, message and stack trace, so the log
                    // and the response get the same full text. Parse, null and DI API failures are
                    // all reported through this one path.
                    log += "\r\n" + exception.ToString();
                    taskResponse.error = exception.ToString();

                    // company is null only when the Company constructor threw. In every other
                    // failure, Disconnect is called here whether or not Connect had succeeded.
                    if (company != null)
                    {
                        company.Disconnect();
                    }
                }

                // The response is sent for every task that reaches this point, whether it
                // succeeded or failed, and error is the only sign of failure. This call is outside
                // the try block, so an exception from it ends the batch and skips this task's log.
                FenviVel.Poller.SendResponse(sapBusinessOneCreateSalesOrderTask, taskResponse, host, key);

                // The log is written after the response is sent, once per task, as a single
                // multi-line entry that holds every step recorded above.
                FenviVel.Logger.Log(log);
            }
        }
    }
}
