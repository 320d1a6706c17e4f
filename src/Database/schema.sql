CREATE TABLE "adjustvalue" (
  "amount" NUMBER,
  "fromno" TEXT COLLATE NOCASE,
  "tono" TEXT COLLATE NOCASE,
  "orderby" NUMBER,
  "totype" TEXT COLLATE NOCASE,
  "type" NUMBER
);

CREATE TABLE "advancetax" (
  "accountno" NUMBER,
  "invtype" NUMBER,
  "mno" TEXT COLLATE NOCASE
);

CREATE TABLE "BillSeries" (
  "SeriesName" TEXT COLLATE NOCASE,
  "billtype" TEXT COLLATE NOCASE,
  "invoicetype" NUMBER,
  "PrintRecordName" TEXT COLLATE NOCASE,
  "PrintRecordNameWin" TEXT COLLATE NOCASE,
  "SerialNo" NUMBER,
  "seriessize" NUMBER
);

CREATE TABLE "chalan" (
  "ccode" NUMBER,
  "cecode" NUMBER,
  "cno" TEXT COLLATE NOCASE,
  "TAXPLAN" TEXT COLLATE NOCASE,
  "billno" TEXT COLLATE NOCASE,
  "cdate" DATETIME,
  "ctype" TEXT COLLATE NOCASE,
  "ETaxAmount" NUMBER,
  "gtotal" NUMBER,
  "Pks" TEXT COLLATE NOCASE,
  "rbreversecharge" TEXT COLLATE NOCASE,
  "rbtaxapplicable" NUMBER,
  "reversechargetax" NUMBER,
  "rtotal" NUMBER,
  "seriesname" TEXT COLLATE NOCASE,
  "taxper" NUMBER
);

CREATE TABLE "chalandetail" (
  "cno" TEXT COLLATE NOCASE,
  "desc" TEXT COLLATE NOCASE
);

CREATE TABLE "checkin" (
  "checkinno" TEXT COLLATE NOCASE,
  "STATECODE" TEXT COLLATE NOCASE,
  "bstno" TEXT COLLATE NOCASE,
  "name" TEXT COLLATE NOCASE
);

CREATE TABLE "checkout" (
  "checkinno" TEXT COLLATE NOCASE,
  "CheckOutNo" TEXT COLLATE NOCASE,
  "CheckOutDate" DATETIME,
  "gross" NUMBER
);

CREATE TABLE "checkoutdetail" (
  "CheckOutNo" TEXT COLLATE NOCASE,
  "roomno" TEXT COLLATE NOCASE,
  "TaxPer" TEXT COLLATE NOCASE,
  "Days" TEXT COLLATE NOCASE,
  "Disper" NUMBER,
  "Rate" NUMBER
);

CREATE TABLE "Company" (
  "STATECODE" TEXT COLLATE NOCASE,
  "address1" TEXT COLLATE NOCASE,
  "address2" TEXT COLLATE NOCASE,
  "authorisedPerson" TEXT COLLATE NOCASE,
  "bstno" TEXT COLLATE NOCASE,
  "city" TEXT COLLATE NOCASE,
  "cstno" TEXT COLLATE NOCASE,
  "dlno" TEXT COLLATE NOCASE,
  "name" TEXT COLLATE NOCASE,
  "nature" TEXT COLLATE NOCASE,
  "pancardno" TEXT COLLATE NOCASE,
  "partytype" NUMBER,
  "phone1" TEXT COLLATE NOCASE,
  "phone2" TEXT COLLATE NOCASE,
  "phone3" TEXT COLLATE NOCASE,
  "pincode" TEXT COLLATE NOCASE,
  "STATE" TEXT COLLATE NOCASE,
  "yearfrom" DATETIME,
  "yearto" DATETIME
);

CREATE TABLE "companylist" (
  "companyno" TEXT COLLATE NOCASE,
  "datafile" TEXT COLLATE NOCASE
);

CREATE TABLE "Credit" (
  "creditno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "adjustment" NUMBER,
  "amount" NUMBER,
  "creditdate" DATETIME,
  "csno" TEXT COLLATE NOCASE,
  "gross" NUMBER,
  "GSTRESPONSE" TEXT COLLATE NOCASE,
  "GSTUPLOADED" NUMBER,
  "INVMODE" TEXT COLLATE NOCASE,
  "lessdiscount" NUMBER,
  "noofitem" TEXT COLLATE NOCASE,
  "postinginaccount" YESNO,
  "PREGST" NUMBER,
  "remarks" TEXT COLLATE NOCASE,
  "roundedoff" NUMBER,
  "seriesname" TEXT COLLATE NOCASE
);

CREATE TABLE "Credit_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "RecPos" NUMBER,
  "prodpos" NUMBER
);

CREATE TABLE "CreditDETAIL" (
  "AutoInc" NUMBER,
  "batchno" TEXT COLLATE NOCASE,
  "creditno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "retinvno" TEXT COLLATE NOCASE,
  "taxtype" TEXT COLLATE NOCASE,
  "amount" NUMBER,
  "batchtoprint" TEXT COLLATE NOCASE,
  "discount" NUMBER,
  "discountper" NUMBER,
  "excise" TEXT COLLATE NOCASE,
  "mrp" NUMBER,
  "orgmrp" NUMBER,
  "orgrate" NUMBER,
  "productpos" NUMBER,
  "qtyrepl" NUMBER,
  "quantity" NUMBER,
  "quantityfree" NUMBER,
  "rate1" NUMBER,
  "rate2" NUMBER,
  "RetInvDate" DATETIME,
  "scheme" TEXT COLLATE NOCASE,
  "status" TEXT COLLATE NOCASE,
  "taxamount" NUMBER
);

CREATE TABLE "Debit" (
  "creditno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "adjustment" NUMBER,
  "amount" NUMBER,
  "creditdate" DATETIME,
  "csno" TEXT COLLATE NOCASE,
  "gross" NUMBER,
  "GSTRESPONSE" TEXT COLLATE NOCASE,
  "GSTUPLOADED" NUMBER,
  "INVMODE" TEXT COLLATE NOCASE,
  "lessdiscount" NUMBER,
  "noofitem" TEXT COLLATE NOCASE,
  "postinginaccount" YESNO,
  "PREGST" NUMBER,
  "prodtax" NUMBER,
  "remarks" TEXT COLLATE NOCASE,
  "roundedoff" NUMBER
);

CREATE TABLE "Debit_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "prodpos" NUMBER
);

CREATE TABLE "DebitDETAIL" (
  "batchno" TEXT COLLATE NOCASE,
  "creditno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "retinvdate" DATETIME,
  "retinvno" TEXT COLLATE NOCASE,
  "taxtype" TEXT COLLATE NOCASE,
  "amount" NUMBER,
  "batchtoprint" TEXT COLLATE NOCASE,
  "discount" NUMBER,
  "discountper" NUMBER,
  "excise" TEXT COLLATE NOCASE,
  "mrp" NUMBER,
  "orgmrp" NUMBER,
  "orgrate" NUMBER,
  "productpos" NUMBER,
  "quantity" NUMBER,
  "quantityfree" NUMBER,
  "rate1" NUMBER,
  "rate2" NUMBER,
  "scheme" TEXT COLLATE NOCASE,
  "status" TEXT COLLATE NOCASE,
  "taxamount" NUMBER
);

CREATE TABLE "distributionparameter" (
  "HeaderSize" NUMBER,
  "recordname" TEXT COLLATE NOCASE
);

CREATE TABLE "FoodBilldetail" (
  "Billno" TEXT COLLATE NOCASE,
  "itemno" TEXT COLLATE NOCASE,
  "taxper" TEXT COLLATE NOCASE,
  "Disper" NUMBER,
  "qty" NUMBER,
  "Rate" NUMBER
);

CREATE TABLE "FoodNServiceBill" (
  "Billno" TEXT COLLATE NOCASE,
  "STATECODE" TEXT COLLATE NOCASE,
  "Billdate" DATETIME,
  "bstno" TEXT COLLATE NOCASE,
  "gross" NUMBER
);

CREATE TABLE "footerdetail" (
  "cramount" NUMBER,
  "dramount" NUMBER,
  "mdate" DATETIME,
  "pcode" NUMBER
);

CREATE TABLE "GridData" (
  "CompanyHeader" TEXT COLLATE NOCASE,
  "Griddata" TEXT COLLATE NOCASE,
  "Header" TEXT COLLATE NOCASE,
  "Noofpages" TEXT COLLATE NOCASE,
  "PageFooter" TEXT COLLATE NOCASE,
  "ReportdatetimeLocation" TEXT COLLATE NOCASE,
  "ReportHeader" TEXT COLLATE NOCASE,
  "Sno" TEXT COLLATE NOCASE
);

CREATE TABLE "groupaccount" (
  "groupaccno" NUMBER,
  "groupname" TEXT COLLATE NOCASE
);

CREATE TABLE "HSNMASTER" (
  "hsnno" TEXT COLLATE NOCASE,
  "description" TEXT COLLATE NOCASE
);

CREATE TABLE "internalpara" (
  "fieldname1" TEXT COLLATE NOCASE,
  "FieldValue1" NUMBER
);

CREATE TABLE "invalidchar" (
  "kchar" TEXT COLLATE NOCASE
);

CREATE TABLE "itemgoods" (
  "name" TEXT COLLATE NOCASE
);

CREATE TABLE "items" (
  "Itemno" TEXT COLLATE NOCASE,
  "gstProdCategory" NUMBER
);

CREATE TABLE "journal" (
  "mno" TEXT COLLATE NOCASE,
  "cleardate" DATETIME,
  "mdate" DATETIME,
  "mop" TEXT COLLATE NOCASE,
  "mopbank" TEXT COLLATE NOCASE,
  "mopdate" DATETIME,
  "mopno" TEXT COLLATE NOCASE,
  "moppay" TEXT COLLATE NOCASE,
  "narration" TEXT COLLATE NOCASE
);

CREATE TABLE "journaldetail" (
  "mno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "acctype" NUMBER,
  "cramount" NUMBER,
  "dramount" NUMBER,
  "mdate" DATETIME
);

CREATE TABLE "mjournal" (
  "mno" TEXT COLLATE NOCASE,
  "refundref" TEXT COLLATE NOCASE,
  "TaxPlanAdvance" TEXT COLLATE NOCASE,
  "AdvanceTaxAmount" NUMBER,
  "AdvanceTaxOnAmount" NUMBER,
  "AutoInc" NUMBER,
  "isAdvancePayment" NUMBER,
  "mdate" DATETIME,
  "PREGST" NUMBER,
  "ReverseChargeBasis" NUMBER,
  "ReverseChargeBasisAmount" NUMBER,
  "Revprodtax" NUMBER,
  "revroundedoff" NUMBER,
  "type" TEXT COLLATE NOCASE,
  "voucherstate" NUMBER
);

CREATE TABLE "mjournaldetail" (
  "mno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "acctype" TEXT COLLATE NOCASE,
  "cramount" NUMBER,
  "dramount" NUMBER
);

CREATE TABLE "MJOURNALREV_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "INVNO" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "prodpos" NUMBER
);

CREATE TABLE "mjournalrevchargedetail" (
  "batchno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "sno" TEXT COLLATE NOCASE,
  "taxplan" TEXT COLLATE NOCASE,
  "discountamount" NUMBER,
  "discountper" NUMBER,
  "freequantity" NUMBER,
  "invtype" TEXT COLLATE NOCASE,
  "mrp" NUMBER,
  "PRODPACK" TEXT COLLATE NOCASE,
  "productpos" NUMBER,
  "purchaserate" NUMBER,
  "quantity" NUMBER,
  "REVDATE" DATETIME,
  "taxamt" NUMBER,
  "total" NUMBER,
  "uidno" TEXT COLLATE NOCASE
);

CREATE TABLE "money" (
  "mno" TEXT COLLATE NOCASE,
  "ProductCode" NUMBER,
  "salespersonno" NUMBER,
  "TaxPlanAdvance" TEXT COLLATE NOCASE,
  "type" NUMBER,
  "AdvanceAmount" NUMBER,
  "AdvanceTaxAmount" NUMBER,
  "AdvanceTaxOnAmount" NUMBER,
  "csno" TEXT COLLATE NOCASE,
  "isAdvancePayment" NUMBER,
  "mdate" DATETIME,
  "MOP" TEXT COLLATE NOCASE,
  "MOPDATE" DATETIME,
  "MOPNO" TEXT COLLATE NOCASE,
  "MRECNO" TEXT COLLATE NOCASE,
  "narration" TEXT COLLATE NOCASE
);

CREATE TABLE "moneydetail" (
  "mno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "acctype" TEXT COLLATE NOCASE,
  "cramount" NUMBER,
  "dramount" NUMBER,
  "mdate" DATETIME,
  "paid" NUMBER
);

CREATE TABLE "openingbalance" (
  "date" DATETIME,
  "no1" TEXT COLLATE NOCASE,
  "type" TEXT COLLATE NOCASE
);

CREATE TABLE "pack" (
  "challantype" NUMBER,
  "invdate" DATETIME,
  "invno" TEXT COLLATE NOCASE
);

CREATE TABLE "parameter" (
  "BillSeriesSize" NUMBER,
  "CentralTaxName" TEXT COLLATE NOCASE,
  "CustomHeadReport" YESNO,
  "defaultprintdestination" TEXT COLLATE NOCASE,
  "defaultprintmode" TEXT COLLATE NOCASE,
  "LocalTaxName" TEXT COLLATE NOCASE,
  "medicinecode" TEXT COLLATE NOCASE,
  "PageEjectReport" YESNO,
  "tearoff" YESNO,
  "tearoffreport" YESNO,
  "tearspaceReport" TEXT COLLATE NOCASE,
  "tinreportword" TEXT COLLATE NOCASE
);

CREATE TABLE "parameter2" (
  "fieldname1" TEXT COLLATE NOCASE,
  "FieldValue1" NUMBER,
  "FiledUsedName" TEXT COLLATE NOCASE,
  "FiledValue2" TEXT COLLATE NOCASE
);

CREATE TABLE "party" (
  "accounttype" NUMBER,
  "pcode" NUMBER,
  "STATECODE" TEXT COLLATE NOCASE,
  "Aadhaarno" TEXT COLLATE NOCASE,
  "address1" TEXT COLLATE NOCASE,
  "address2" TEXT COLLATE NOCASE,
  "address3" TEXT COLLATE NOCASE,
  "bstno" TEXT COLLATE NOCASE,
  "city" TEXT COLLATE NOCASE,
  "cropening" NUMBER,
  "cstno" TEXT COLLATE NOCASE,
  "dlno" TEXT COLLATE NOCASE,
  "dropening" NUMBER,
  "email" TEXT COLLATE NOCASE,
  "faxno" TEXT COLLATE NOCASE,
  "pancardno" TEXT COLLATE NOCASE,
  "PartyDistanceInKM" NUMBER,
  "partytype" NUMBER,
  "phone1" TEXT COLLATE NOCASE,
  "pincode" TEXT COLLATE NOCASE,
  "PLACEOFSUPPLY" TEXT COLLATE NOCASE,
  "pname" TEXT COLLATE NOCASE,
  "prefby" TEXT COLLATE NOCASE,
  "SEZTYPE" NUMBER,
  "state" TEXT COLLATE NOCASE,
  "Supplier" YESNO
);

CREATE TABLE "prodstockopening" (
  "purchaserate" NUMBER,
  "quantity" NUMBER,
  "quantityfree" NUMBER
);

CREATE TABLE "product" (
  "company" NUMBER,
  "pno1" NUMBER,
  "prodpack" TEXT COLLATE NOCASE,
  "unit" NUMBER,
  "groupname" TEXT COLLATE NOCASE,
  "gstProdCategory" NUMBER,
  "itc" NUMBER,
  "pack1" TEXT COLLATE NOCASE,
  "pack2" TEXT COLLATE NOCASE,
  "pname" TEXT COLLATE NOCASE,
  "pno" TEXT COLLATE NOCASE,
  "producttype" TEXT COLLATE NOCASE,
  "PURCHASETAX" NUMBER,
  "SaleTax" NUMBER,
  "SaleTaxRetail" NUMBER
);

CREATE TABLE "productcategory" (
  "hsnno" TEXT COLLATE NOCASE,
  "categoryname" TEXT COLLATE NOCASE
);

CREATE TABLE "ProductServe" (
  "itemno" TEXT COLLATE NOCASE,
  "gstProdCategory" NUMBER,
  "ITC" TEXT COLLATE NOCASE,
  "itemname" TEXT COLLATE NOCASE,
  "ProdPack" TEXT COLLATE NOCASE
);

CREATE TABLE "pur_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "prodpos" NUMBER
);

CREATE TABLE "purchase" (
  "invno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "sno" TEXT COLLATE NOCASE,
  "STATECODE" TEXT COLLATE NOCASE,
  "SubSupplyNo" TEXT COLLATE NOCASE,
  "transid" TEXT COLLATE NOCASE,
  "TransModeNo" NUMBER,
  "actualrate" NUMBER,
  "autoinc" NUMBER,
  "cashdiscountamount" NUMBER,
  "CstSuffered" TEXT COLLATE NOCASE,
  "Excise" TEXT COLLATE NOCASE,
  "exciseamt" NUMBER,
  "frieght" TEXT COLLATE NOCASE,
  "gross" NUMBER,
  "GSTRESPONSE" TEXT COLLATE NOCASE,
  "GSTUPLOADED" TEXT COLLATE NOCASE,
  "invamt" NUMBER,
  "invdate" DATETIME,
  "INVMODE" TEXT COLLATE NOCASE,
  "invoicetype" NUMBER,
  "kotamt" NUMBER,
  "lrdate" DATETIME,
  "lrno" TEXT COLLATE NOCASE,
  "noitem" TEXT COLLATE NOCASE,
  "orderno" TEXT COLLATE NOCASE,
  "orgmrp" NUMBER,
  "otheradj" NUMBER,
  "PartyDistanceInKM" NUMBER,
  "partypincode" TEXT COLLATE NOCASE,
  "proddis" NUMBER,
  "prodtax" NUMBER,
  "remarks" TEXT COLLATE NOCASE,
  "ReverseChargeBasis" NUMBER,
  "ReverseChargeBasisAmount" NUMBER,
  "Revprodtax" NUMBER,
  "roundedoff" NUMBER,
  "sdate" DATETIME,
  "total" NUMBER,
  "transport" TEXT COLLATE NOCASE,
  "type" NUMBER,
  "VehicleNo" TEXT COLLATE NOCASE
);

CREATE TABLE "purchasedetail" (
  "batchno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "sno" TEXT COLLATE NOCASE,
  "taxper" TEXT COLLATE NOCASE,
  "discountamount" NUMBER,
  "discountper" NUMBER,
  "mrp" NUMBER,
  "netamount" NUMBER,
  "netrate" NUMBER,
  "productpos" NUMBER,
  "purchaserate" NUMBER,
  "qtybilled" NUMBER,
  "qtyfree" NUMBER,
  "qtyrepl" NUMBER,
  "scheme" TEXT COLLATE NOCASE,
  "tax" NUMBER,
  "total" NUMBER
);

CREATE TABLE "Purrev_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "PartyName" TEXT COLLATE NOCASE,
  "prodpos" NUMBER
);

CREATE TABLE "purrevchargedetail" (
  "batchno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "sno" TEXT COLLATE NOCASE,
  "taxplan" TEXT COLLATE NOCASE,
  "discountamount" NUMBER,
  "discountper" NUMBER,
  "freequantity" NUMBER,
  "invtype" TEXT COLLATE NOCASE,
  "mrp" NUMBER,
  "productpos" NUMBER,
  "purchaserate" NUMBER,
  "quantity" NUMBER,
  "revdate" DATETIME,
  "SeriesName" TEXT COLLATE NOCASE,
  "taxamt" NUMBER,
  "total" NUMBER,
  "UIDNO" TEXT COLLATE NOCASE
);

CREATE TABLE "RESTAURENT" (
  "SNO" TEXT COLLATE NOCASE
);

CREATE TABLE "RestaurentBill" (
  "BILLNO" TEXT COLLATE NOCASE,
  "RestaurentNo" TEXT COLLATE NOCASE,
  "STATECODE" TEXT COLLATE NOCASE,
  "Billdate" DATETIME,
  "BILLSERIES" TEXT COLLATE NOCASE,
  "bstno" TEXT COLLATE NOCASE,
  "gross" NUMBER
);

CREATE TABLE "RestaurentBilldetail" (
  "Billno" TEXT COLLATE NOCASE,
  "itemno" TEXT COLLATE NOCASE,
  "taxper" TEXT COLLATE NOCASE,
  "Disper" NUMBER,
  "qty" NUMBER,
  "rate" NUMBER
);

CREATE TABLE "room" (
  "roomno" TEXT COLLATE NOCASE,
  "gstProdCategory" NUMBER
);

CREATE TABLE "sale" (
  "DELIVERYSTATE" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "seriesname" TEXT COLLATE NOCASE,
  "STATECODE" TEXT COLLATE NOCASE,
  "STATECODESUPPLY" TEXT COLLATE NOCASE,
  "SubSupplyNo" TEXT COLLATE NOCASE,
  "TAXPLAN" TEXT COLLATE NOCASE,
  "transid" TEXT COLLATE NOCASE,
  "TransModeNo" NUMBER,
  "ADDRESSOFDELIVERY" TEXT COLLATE NOCASE,
  "cancel" TEXT COLLATE NOCASE,
  "cashdiscount" NUMBER,
  "csno" TEXT COLLATE NOCASE,
  "Deliverypincode" TEXT COLLATE NOCASE,
  "frieght" NUMBER,
  "gross" NUMBER,
  "GSTRESPONSE" TEXT COLLATE NOCASE,
  "GSTUPLOADED" TEXT COLLATE NOCASE,
  "invdate" DATETIME,
  "INVMODE" TEXT COLLATE NOCASE,
  "invoicetype" NUMBER,
  "invtime" DATETIME,
  "invtype" NUMBER,
  "lrdate" DATETIME,
  "lrno" TEXT COLLATE NOCASE,
  "noitem" TEXT COLLATE NOCASE,
  "orderdate" DATETIME,
  "orderno" TEXT COLLATE NOCASE,
  "otheradj" NUMBER,
  "PartyDistanceInKM" NUMBER,
  "partypincode" TEXT COLLATE NOCASE,
  "PLACEOFDELIVERY" TEXT COLLATE NOCASE,
  "PLACEOFSUPPLY" TEXT COLLATE NOCASE,
  "prodwisediscount" NUMBER,
  "prodwisetax" NUMBER,
  "rdpermit" TEXT COLLATE NOCASE,
  "remarks" TEXT COLLATE NOCASE,
  "roundedoff" NUMBER,
  "SUPDELIVERYISSAME" NUMBER,
  "TaxAmountOn" NUMBER,
  "total" NUMBER,
  "TotalPks" NUMBER,
  "transport" TEXT COLLATE NOCASE,
  "type" NUMBER,
  "VehicleNo" TEXT COLLATE NOCASE
);

CREATE TABLE "Sale_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "RecPos" NUMBER,
  "prodpos" NUMBER
);

CREATE TABLE "SALEDETAIL" (
  "batchno" TEXT COLLATE NOCASE,
  "cnno" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "recpos" NUMBER,
  "TAXPER" TEXT COLLATE NOCASE,
  "amount" NUMBER,
  "batchtoprint" TEXT COLLATE NOCASE,
  "discount" NUMBER,
  "discountper" NUMBER,
  "discountrs" NUMBER,
  "DisForNet" NUMBER,
  "excise" TEXT COLLATE NOCASE,
  "freequantity" NUMBER,
  "mrp" NUMBER,
  "netamount" NUMBER,
  "NetRate" NUMBER,
  "orgmrp" NUMBER,
  "orgrate" NUMBER,
  "productpos" NUMBER,
  "quantity" NUMBER,
  "rate" NUMBER,
  "repqty" NUMBER,
  "tax" NUMBER
);

CREATE TABLE "ServiceBilldetail" (
  "Billno" TEXT COLLATE NOCASE,
  "serviceno" TEXT COLLATE NOCASE,
  "taxper" TEXT COLLATE NOCASE,
  "Disper" NUMBER,
  "qty" NUMBER,
  "Rate" NUMBER
);

CREATE TABLE "services" (
  "serviceno" TEXT COLLATE NOCASE,
  "gstProdCategory" NUMBER
);

CREATE TABLE "StateMaster" (
  "StateName" TEXT COLLATE NOCASE,
  "StateType" TEXT COLLATE NOCASE,
  "StateCode" TEXT COLLATE NOCASE,
  "StateShortCode" TEXT COLLATE NOCASE
);

CREATE TABLE "stock" (
  "batchno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "expdate" DATETIME
);

CREATE TABLE "subsupplytype" (
  "sno" TEXT COLLATE NOCASE,
  "subsupplyname" TEXT COLLATE NOCASE
);

CREATE TABLE "taxplan" (
  "taxname" TEXT COLLATE NOCASE,
  "applicablefor" NUMBER,
  "account" NUMBER,
  "percent" NUMBER,
  "taxsur" NUMBER,
  "afterbefore" NUMBER,
  "orderby" NUMBER,
  "printname" TEXT COLLATE NOCASE,
  "taxplanaccount" NUMBER,
  "reimbursable" NUMBER,
  "TaxOnRate" NUMBER,
  "TaxOnFree" YESNO,
  "CalculateOn" NUMBER,
  "InclusiveInMrp" YESNO,
  "InclusiveInSaleRate" YESNO,
  "LessPerOnAmt" NUMBER,
  "ExciseOnMrp" NUMBER,
  "MrpExcisePer" NUMBER,
  "Sno" TEXT COLLATE NOCASE,
  "schemewisetaxplan" NUMBER,
  "doinclusiveafterdiscount" NUMBER,
  "interstatetax" NUMBER,
  "showkot" TEXT COLLATE NOCASE,
  "TAXINQTY" NUMBER
);

CREATE TABLE "taxplanstructure" (
  "AccountNo" NUMBER,
  "GSTTYPE" NUMBER,
  "StructureName" TEXT COLLATE NOCASE
);

CREATE TABLE "temp" (
  "dstring" TEXT COLLATE NOCASE,
  "dstring1" TEXT COLLATE NOCASE,
  "ddouble" NUMBER,
  "ddouble1" NUMBER,
  "dinteger" NUMBER
);

CREATE TABLE "temp1" (
  "dlong" NUMBER,
  "dstring" TEXT COLLATE NOCASE,
  "ddouble1" NUMBER,
  "dinteger" NUMBER
);

CREATE TABLE "temp3" (
  "InvNo" TEXT COLLATE NOCASE
);

CREATE TABLE "temp4" (
  "string1" TEXT COLLATE NOCASE,
  "double1" NUMBER,
  "double10" NUMBER,
  "double11" NUMBER,
  "double2" NUMBER,
  "double3" NUMBER,
  "double4" NUMBER,
  "double5" NUMBER,
  "double6" NUMBER,
  "double7" NUMBER,
  "double8" NUMBER,
  "double9" NUMBER,
  "InvNo" TEXT COLLATE NOCASE,
  "string10" TEXT COLLATE NOCASE,
  "string11" TEXT COLLATE NOCASE,
  "string2" TEXT COLLATE NOCASE,
  "string3" TEXT COLLATE NOCASE,
  "string4" TEXT COLLATE NOCASE,
  "string5" TEXT COLLATE NOCASE,
  "string6" TEXT COLLATE NOCASE,
  "string7" TEXT COLLATE NOCASE,
  "string8" TEXT COLLATE NOCASE,
  "string9" TEXT COLLATE NOCASE
);

CREATE TABLE "Tout_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "RecPos" NUMBER,
  "prodpos" NUMBER
);

CREATE TABLE "transferin" (
  "invno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "sno" TEXT COLLATE NOCASE,
  "STATECODE" TEXT COLLATE NOCASE,
  "SubSupplyNo" TEXT COLLATE NOCASE,
  "transid" TEXT COLLATE NOCASE,
  "TransModeNo" NUMBER,
  "actualrate" NUMBER,
  "autoinc" NUMBER,
  "cashdiscountamount" NUMBER,
  "CstSuffered" TEXT COLLATE NOCASE,
  "Excise" TEXT COLLATE NOCASE,
  "exciseamt" NUMBER,
  "frieght" TEXT COLLATE NOCASE,
  "gross" NUMBER,
  "invamt" NUMBER,
  "invdate" DATETIME,
  "invoicetype" NUMBER,
  "kotamt" NUMBER,
  "lrdate" DATETIME,
  "lrno" TEXT COLLATE NOCASE,
  "noitem" TEXT COLLATE NOCASE,
  "orgmrp" NUMBER,
  "otheradj" NUMBER,
  "PartyDistanceInKM" NUMBER,
  "partypincode" TEXT COLLATE NOCASE,
  "postinginaccount" YESNO,
  "proddis" NUMBER,
  "prodtax" NUMBER,
  "remarks" TEXT COLLATE NOCASE,
  "roundedoff" NUMBER,
  "sdate" DATETIME,
  "total" NUMBER,
  "transport" TEXT COLLATE NOCASE,
  "type" NUMBER,
  "VehicleNo" TEXT COLLATE NOCASE
);

CREATE TABLE "transferindetail" (
  "batchno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "sno" TEXT COLLATE NOCASE,
  "taxper" TEXT COLLATE NOCASE,
  "discountamount" NUMBER,
  "discountper" NUMBER,
  "mrp" NUMBER,
  "netamount" NUMBER,
  "NETrate" NUMBER,
  "productpos" NUMBER,
  "purchaserate" NUMBER,
  "qtybilled" NUMBER,
  "qtyfree" NUMBER,
  "qtyrepl" NUMBER,
  "tax" NUMBER,
  "total" NUMBER
);

CREATE TABLE "transferout" (
  "invno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "STATECODE" TEXT COLLATE NOCASE,
  "SubSupplyNo" TEXT COLLATE NOCASE,
  "transid" TEXT COLLATE NOCASE,
  "transmodeno" NUMBER,
  "cashdiscount" NUMBER,
  "csno" TEXT COLLATE NOCASE,
  "frieght" TEXT COLLATE NOCASE,
  "gross" NUMBER,
  "invdate" DATETIME,
  "invoicetype" NUMBER,
  "invtype" NUMBER,
  "lrdate" DATETIME,
  "lrno" TEXT COLLATE NOCASE,
  "noitem" TEXT COLLATE NOCASE,
  "orderdate" DATETIME,
  "orderno" TEXT COLLATE NOCASE,
  "otheradj" NUMBER,
  "PartyDistanceInKM" NUMBER,
  "partypincode" TEXT COLLATE NOCASE,
  "PLACEOFDELIVERY" TEXT COLLATE NOCASE,
  "PLACEOFSUPPLY" TEXT COLLATE NOCASE,
  "postinginaccount" YESNO,
  "prodwisediscount" NUMBER,
  "prodwisetax" NUMBER,
  "rdpermit" TEXT COLLATE NOCASE,
  "remarks" TEXT COLLATE NOCASE,
  "roundedoff" NUMBER,
  "seriesname" TEXT COLLATE NOCASE,
  "total" NUMBER,
  "transport" TEXT COLLATE NOCASE,
  "type" NUMBER,
  "VehicleNo" TEXT COLLATE NOCASE
);

CREATE TABLE "transferoutdetail" (
  "batchno" TEXT COLLATE NOCASE,
  "invno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "taxper" TEXT COLLATE NOCASE,
  "amount" NUMBER,
  "batchtoprint" TEXT COLLATE NOCASE,
  "discount" NUMBER,
  "discountper" NUMBER,
  "discountrs" NUMBER,
  "DisForNet" NUMBER,
  "excise" TEXT COLLATE NOCASE,
  "freequantity" NUMBER,
  "mrp" NUMBER,
  "netamount" NUMBER,
  "orgmrp" NUMBER,
  "orgrate" NUMBER,
  "productpos" NUMBER,
  "quantity" NUMBER,
  "rate" NUMBER,
  "repqty" NUMBER,
  "tax" NUMBER
);

CREATE TABLE "transmode" (
  "sno" NUMBER,
  "transmodename" TEXT COLLATE NOCASE
);

CREATE TABLE "TransportMaster" (
  "statecode" TEXT COLLATE NOCASE,
  "transId" TEXT COLLATE NOCASE,
  "address1" TEXT COLLATE NOCASE,
  "address2" TEXT COLLATE NOCASE,
  "City" TEXT COLLATE NOCASE,
  "email" TEXT COLLATE NOCASE,
  "phone1" TEXT COLLATE NOCASE,
  "pincode" TEXT COLLATE NOCASE,
  "transgstin" TEXT COLLATE NOCASE,
  "Transportname" TEXT COLLATE NOCASE
);

CREATE TABLE "unit" (
  "unitno" NUMBER,
  "unitname" TEXT COLLATE NOCASE
);

CREATE TABLE "voucher" (
  "mno" TEXT COLLATE NOCASE,
  "ProductCode" NUMBER,
  "salespersonno" NUMBER,
  "TaxPlanAdvance" TEXT COLLATE NOCASE,
  "AdvanceAmount" NUMBER,
  "AdvanceTaxAmount" NUMBER,
  "AdvanceTaxOnAmount" NUMBER,
  "AutoInc" NUMBER,
  "cleardate" DATETIME,
  "csno" TEXT COLLATE NOCASE,
  "isAdvancePayment" NUMBER,
  "mdate" DATETIME,
  "MOP" TEXT COLLATE NOCASE,
  "mopbank" TEXT COLLATE NOCASE,
  "MOPDATE" DATETIME,
  "MOPNO" TEXT COLLATE NOCASE,
  "moppay" TEXT COLLATE NOCASE,
  "narration" TEXT COLLATE NOCASE,
  "ReverseChargeBasis" NUMBER,
  "ReverseChargeBasisAmount" NUMBER,
  "Revprodtax" NUMBER,
  "revroundedoff" NUMBER,
  "TotalAmt" NUMBER,
  "type" NUMBER,
  "voucherstate" NUMBER
);

CREATE TABLE "voucherdetail" (
  "dramount" NUMBER,
  "mno" TEXT COLLATE NOCASE,
  "pcode" NUMBER,
  "acctype" TEXT COLLATE NOCASE,
  "Cramount" NUMBER,
  "mdate" DATETIME,
  "paid" NUMBER
);

CREATE TABLE "VOUCHERREV_TaxAc" (
  "BATCHNO" TEXT COLLATE NOCASE,
  "INVNO" TEXT COLLATE NOCASE,
  "PNO1" NUMBER,
  "prodpos" NUMBER
);

CREATE TABLE "voucherrevchargedetail" (
  "batchno" TEXT COLLATE NOCASE,
  "pno1" NUMBER,
  "sno" TEXT COLLATE NOCASE,
  "taxplan" TEXT COLLATE NOCASE,
  "discountamount" NUMBER,
  "discountper" NUMBER,
  "freequantity" NUMBER,
  "gstProdCategory" NUMBER,
  "invtype" TEXT COLLATE NOCASE,
  "mrp" NUMBER,
  "PRODPACK" TEXT COLLATE NOCASE,
  "productpos" NUMBER,
  "purchaserate" NUMBER,
  "quantity" NUMBER,
  "REVDATE" DATETIME,
  "taxamt" NUMBER,
  "total" NUMBER,
  "uidno" TEXT COLLATE NOCASE
);
