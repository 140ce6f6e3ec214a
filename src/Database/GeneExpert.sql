-- Tables and columns of the lab system's database that this program reads and writes.
CREATE TABLE Options (Description nvarchar(100), Contents nvarchar(1000), UserName nvarchar(50));
CREATE TABLE Lists (Code nvarchar(50), ListType nvarchar(50), Text nvarchar(200), ListOrder int, InUse bit, [Default] nvarchar(200));
CREATE TABLE AnalyserTestCodeMapping (NetAcquireTestCode nvarchar(50), EquipmentAnalyserCode nvarchar(50), TestName nvarchar(100), AnalyserName nvarchar(50), DateTimeOfRecord datetime, Department nvarchar(50));
CREATE TABLE Organisms (Name nvarchar(100), GroupName nvarchar(100), ListOrder int, Code nvarchar(50), ShortName nvarchar(50), ReportName nvarchar(100));
CREATE TABLE Isolates (SampleID float, IsolateNumber int, OrganismGroup nvarchar(100), OrganismName nvarchar(100), Qualifier nvarchar(100), HealthLink bit, UserName nvarchar(50), RecordDateTime datetime, Valid int, NonReportable tinyint);
CREATE TABLE Observations (SampleID float, Discipline nvarchar(50), Comment nvarchar(2000), UserName nvarchar(50), DateTimeOfRecord datetime);
CREATE TABLE Faeces (SampleID float, pcDone bit, pc nvarchar(50), SeleniteDone bit, Selenite nvarchar(50), Screen int, Purity int, API int,
  APICode0 nvarchar(50), APICode1 nvarchar(50), APICode2 nvarchar(50), APICode3 nvarchar(50), APICode4 nvarchar(50),
  APIName0 nvarchar(50), APIName1 nvarchar(50), APIName2 nvarchar(50), APIName3 nvarchar(50), APIName4 nvarchar(50),
  Lact nvarchar(50), Urea nvarchar(50), Camp nvarchar(50), CampLatex nvarchar(50), Gram nvarchar(50), CampCulture nvarchar(50),
  PC0157 nvarchar(50), PC0157Latex nvarchar(50), PC0157Report nvarchar(50), EPC nvarchar(50), chkOccult int, Occult nvarchar(50),
  Rota nvarchar(50), Adeno nvarchar(50), ToxinAL nvarchar(50), ToxinATA nvarchar(50), Aus nvarchar(50), OP0 nvarchar(50), OP1 nvarchar(50), OP2 nvarchar(50),
  Valid bit, CRP nvarchar(50), OB0 nvarchar(50), OB1 nvarchar(50), OB2 nvarchar(50), ToxinAB nvarchar(50), Cryptosporidium nvarchar(50),
  OP nvarchar(50), HPylori nvarchar(50), Healthlink bit, UserName nvarchar(50), DateTimeOfRecord datetime, CDiffCulture nvarchar(50),
  GDH nvarchar(50), PCR nvarchar(200), GiardiaLambila nvarchar(50), GDHDetail nvarchar(50), PCRDetail nvarchar(200));
CREATE TABLE PrintValidLog (SampleID float, Department nvarchar(10), Printed tinyint, Valid tinyint, PrintedBy nvarchar(50), PrintedDateTime datetime,
  ValidatedBy nvarchar(50), ValidatedDateTime datetime, SignOff bit, SignOffBy nvarchar(50), SignOffDateTime datetime);
CREATE TABLE TraceGeneExpert (Trace nvarchar(4000), DateTime datetime, Analyser nvarchar(50), SampleID nvarchar(50));
CREATE TABLE ErrorLog (ModuleName nvarchar(100), ProcedureName nvarchar(100), ErrorLineNumber int, SQLStatement nvarchar(4000), ErrorDescription nvarchar(4000),
  UserName nvarchar(50), MachineName nvarchar(50), DateTime datetime, EventDesc nvarchar(1000), AppName nvarchar(50), AppVersion nvarchar(20), EventCounter int, eMailed bit);
