-- IxneNix database: tables, the tbl_EventCalendar view, the stored procedures the code calls,
-- and the seed data a fresh database needs. Plain T-SQL, batches separated by GO.
-- Sign-on after a fresh load: Username admin, Password admin (tbl_Contacts RecNum 1, SiteID 1).

-- Counters, lookups and settings
CREATE TABLE tbl_Counters (RecID int NOT NULL PRIMARY KEY, HazardID int, IncidentID int, MailID int, IncidentTypeID int,
  RecordActionID int, TempAttachmentCount int, CallID int, UnmanagedContacts int)
CREATE TABLE tbl_SystemLabels (SystemLabel nvarchar(50) NOT NULL PRIMARY KEY, CustomLabel nvarchar(255))
CREATE TABLE tbl_ServiceState (RecID int NOT NULL PRIMARY KEY, MelleRio datetime, ValreRa datetime)
CREATE TABLE tbl_MultiSites (SiteID int NOT NULL PRIMARY KEY, SiteName nvarchar(100), SiteDSN nvarchar(500), SiteStatus bit)
CREATE TABLE tbl_POP3 (POP3ID int NOT NULL PRIMARY KEY, POP3Server nvarchar(255), POP3Profile nvarchar(255), POP3Password nvarchar(255), Status bit)
CREATE TABLE tbl_FileTypes (FileExtension nvarchar(10) NOT NULL PRIMARY KEY, MimeType nvarchar(100))
CREATE TABLE tbl_Status (StatusID int NOT NULL PRIMARY KEY, Status nvarchar(50))
CREATE TABLE tbl_Priority (PriorityID int NOT NULL PRIMARY KEY, PriorityDesc nvarchar(50))
-- ReceivedByTitle is how the reporting dashboard reads ReceivedBy
CREATE TABLE tbl_ReceivedBy (ReceivedByID int NOT NULL PRIMARY KEY, ReceivedBy nvarchar(100), ReceivedByTitle AS ReceivedBy)
CREATE TABLE tbl_HazardType (HazardTypeID int NOT NULL PRIMARY KEY, HazardType nvarchar(100))
CREATE TABLE tbl_Location (LocationID int NOT NULL PRIMARY KEY, Location nvarchar(100))
CREATE TABLE tbl_Consequence (ConsequenceID int NOT NULL PRIMARY KEY, ConsequenceDescriptor nvarchar(100), ConsequenceLevel int)
CREATE TABLE tbl_Likelihood (LikelihoodID int NOT NULL PRIMARY KEY, LikelihoodDescriptor nvarchar(100), LikelihoodLevel int)
CREATE TABLE tbl_LevelOfRisk (RiskID int NOT NULL PRIMARY KEY, ShortDescription nvarchar(50), Description nvarchar(255))
CREATE TABLE tbl_RiskAnalysisMatrix (ConsequenceID int NOT NULL, LikelihoodID int NOT NULL, RiskID int, PRIMARY KEY (ConsequenceID, LikelihoodID))
CREATE TABLE tbl_HazardInvestigationList1 (List1ID int NOT NULL PRIMARY KEY, List1Value nvarchar(100))
CREATE TABLE tbl_HazardInvestigationList2 (List2ID int NOT NULL PRIMARY KEY, List2Value nvarchar(100))
CREATE TABLE tbl_HazardInvestigationList3 (List3ID int NOT NULL PRIMARY KEY, List3Value nvarchar(100))
CREATE TABLE tbl_IncidentInvestigationList1 (List1ID int NOT NULL PRIMARY KEY, List1Value nvarchar(100))
CREATE TABLE tbl_IncidentInvestigationList2 (List2ID int NOT NULL PRIMARY KEY, List2Value nvarchar(100))
CREATE TABLE tbl_IncidentInvestigationList3 (List3ID int NOT NULL PRIMARY KEY, List3Value nvarchar(100))
CREATE TABLE tbl_MedicalAttention (MedicalAttentionID int NOT NULL PRIMARY KEY, MedicalAttention nvarchar(100))
CREATE TABLE tbl_NatureOfInjuryDisease (NatureOfInjuryDiseaseID int NOT NULL PRIMARY KEY, NatureOfInjuryDisease nvarchar(100))
CREATE TABLE tbl_BodilyLocation (BodilyLocationID int NOT NULL PRIMARY KEY, BodilyLocation nvarchar(100))
CREATE TABLE tbl_AgencyOfInjuryDisease (AgencyOfInjuryDiseaseID int NOT NULL PRIMARY KEY, AgencyOfInjuryDisease nvarchar(100))
CREATE TABLE tbl_MechanismOfInjuryDisease (MechanismOfInjuryDiseaseID int NOT NULL PRIMARY KEY, MechanismOfInjuryDisease nvarchar(100))
CREATE TABLE tbl_ActionTypes (ActionTypeID int NOT NULL PRIMARY KEY, ActionType nvarchar(100))
CREATE TABLE tbl_ActionStatus (ActionStatusID int NOT NULL PRIMARY KEY, ActionStatus nvarchar(100))
CREATE TABLE tbl_ActionRisk (RiskID int NOT NULL PRIMARY KEY, Risk nvarchar(100))
CREATE TABLE tbl_ActionCustom1 (ActionCustom1ID int NOT NULL PRIMARY KEY, ActionCustom1 nvarchar(100))
CREATE TABLE tbl_ActionCustom2 (ActionCustom2ID int NOT NULL PRIMARY KEY, ActionCustom2 nvarchar(100))
CREATE TABLE tbl_ActionCustom3 (ActionCustom3ID int NOT NULL PRIMARY KEY, ActionCustom3 nvarchar(100))
CREATE TABLE tbl_RecordActions (ActionID int NOT NULL PRIMARY KEY, ActionName nvarchar(100))
CREATE TABLE tbl_RecordTypes (RecordTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, RecordType nvarchar(100), RecordDescription nvarchar(255),
  PrimaryDisplayName nvarchar(100), PrimaryAddress nvarchar(255), SecondaryDisplayName nvarchar(100), SecondaryAddress nvarchar(255),
  PriorityStart int, Status bit, OpenConfirmationOnAutoLog bit, Signature nvarchar(max),
  RecordWSubject nvarchar(500), RecordWMessage nvarchar(max), RecordItemWSubject nvarchar(500), RecordItemWMessage nvarchar(max),
  DDSubject nvarchar(500), DDMessage nvarchar(max), DDAlert int, RecordItemAASubject nvarchar(500), RecordItemAAMessage nvarchar(max),
  ANSubject nvarchar(500), ANMessage nvarchar(max), AENSubject nvarchar(500), AENMessage nvarchar(max),
  NewNotificationSubject nvarchar(500), NewNotificationMessage nvarchar(max), ClosedNotificationSubject nvarchar(500), ClosedNotificationMessage nvarchar(max),
  SignOffNotificationSubject nvarchar(500), SignOffNotificationMessage nvarchar(max),
  StartHour int, StartMin int, EndHour int, EndMin int, OnlyWeekdays bit, SiteExclusion int)
CREATE TABLE tbl_RecordTypeDueDates (RecordTypeID int NOT NULL, PriorityID int NOT NULL, DisplayLabel nvarchar(100), NumMins int, AbsoluteMins bit,
  PRIMARY KEY (RecordTypeID, PriorityID))
CREATE TABLE tbl_VisualAlerts (RecordTypeID int NOT NULL PRIMARY KEY, Alert1 int, Alert1Colour nvarchar(20), Alert2 int, Alert2Colour nvarchar(20),
  Alert3 int, Alert3Colour nvarchar(20), Alert4 int, Alert4Colour nvarchar(20), Alert5 int, Alert5Colour nvarchar(20))
CREATE TABLE tbl_RecordUpdateTemplates (TemplateID int IDENTITY(1,1) NOT NULL PRIMARY KEY, TemplateName nvarchar(255), DateEntered datetime, LastUpdated datetime,
  UpdateTypeID int, MailTo nvarchar(max), MailCc nvarchar(max), MailBcc nvarchar(max), Subject nvarchar(500), Body nvarchar(max), SignatureID int)

-- People
CREATE TABLE tbl_Contacts (RecNum int NOT NULL PRIMARY KEY, CID int, SiteID int, DateEntered datetime, LastUpdated datetime,
  Username nvarchar(100), Password nvarchar(100), Title nvarchar(50), FirstName nvarchar(100), MiddleName nvarchar(100), Surname nvarchar(100),
  KnownAs nvarchar(100), JobTitle nvarchar(100), EmployeeNumber nvarchar(50), Company nvarchar(255), Site nvarchar(100), CostCentre nvarchar(100),
  BOrg1 nvarchar(100), BOrg2 nvarchar(100), BOrg3 nvarchar(100), BOrg4 nvarchar(100), BDepartment nvarchar(100), BComputerNumber nvarchar(100),
  BPhone nvarchar(50), BFax nvarchar(50), BMobile nvarchar(50), BEmail nvarchar(255), BEmailSignature nvarchar(max), BWeb nvarchar(255),
  BStreet nvarchar(255), BCity nvarchar(100), BState nvarchar(100), BZip nvarchar(20), BCountry nvarchar(100),
  HPhone nvarchar(50), HFax nvarchar(50), HMobile nvarchar(50), HEmail nvarchar(255), HEmailSignature nvarchar(max), HWeb nvarchar(255),
  HStreet nvarchar(255), HCity nvarchar(100), HState nvarchar(100), HZip nvarchar(20), HCountry nvarchar(100), Notes nvarchar(max),
  Status bit, IsUser bit, IsAdministrator bit, LogonStatus bit, CanRunReports bit, CanRunAdminReports bit,
  bCustom1 bit, bCustom2 bit, bCustom3 bit, tCustom1 nvarchar(255), tCustom2 nvarchar(255), tCustom3 nvarchar(255), SysReplication int)
CREATE TABLE tbl_Users (UserID int NOT NULL PRIMARY KEY, FirstName nvarchar(100), LastName nvarchar(100), Archived bit)
CREATE TABLE tbl_Groups (GroupID int NOT NULL PRIMARY KEY, GroupName nvarchar(100))
CREATE TABLE tbl_Queues (QueueID int NOT NULL PRIMARY KEY, QueueName nvarchar(100), QueueStatus int)
CREATE TABLE tbl_QueueUsers (UserID int NOT NULL, QueueID int NOT NULL, PRIMARY KEY (UserID, QueueID))
CREATE TABLE tbl_CallStatus (CallStatusID int NOT NULL PRIMARY KEY, CallStatusTitle nvarchar(100))
CREATE TABLE tbl_CallType (CallTypeID int NOT NULL PRIMARY KEY, CallTypeTitle nvarchar(100))

-- Hazards
CREATE TABLE tbl_Hazards (HazardID int NOT NULL PRIMARY KEY, SiteID int, SysReplication int, DateEntered datetime, LastUpdated datetime,
  LoggedByID int, UpdatedByID int, ReferenceNum nvarchar(100), Description nvarchar(max), Details nvarchar(max), Suggestion nvarchar(max),
  Notes nvarchar(max), HazardDate datetime, ReportedDate datetime, HazardTypeID int, ReportedBy nvarchar(255), ReportedByID int,
  ReceivedByID int, LocationID int, StatusID int, PriorityID int, DueDate datetime, OwnerID int, HazardLocked int, SignOff int,
  DueDateNotification bit)
CREATE TABLE tbl_HazardRiskAssessment (HazardID int NOT NULL PRIMARY KEY, SiteID int, SysReplication int, ConsequenceID int, LikelihoodID int,
  RiskID int, ControlsRequired nvarchar(max), Elimination nvarchar(max), Substitution nvarchar(max), Engineering nvarchar(max),
  Administrative nvarchar(max), PersonalProtectiveEquipment nvarchar(max))
CREATE TABLE tbl_HazardInvestigation (HazardID int NOT NULL PRIMARY KEY, SiteID int, SysReplication int, Question1 bit, Question2 bit, Question3 bit,
  Question5Cbox1 bit, Question5Cbox2 bit, Question5Cbox3 bit, Question5List1 int, Question5List2 int, Question5List3 int,
  Question1Response nvarchar(max), Question2Response nvarchar(max), Question3Response nvarchar(max), Question4Response nvarchar(max))
CREATE TABLE tbl_HazardContacts (HazardID int NOT NULL, ContactSlotID int NOT NULL, SiteID int, SysReplication int, RecNum int,
  Title nvarchar(50), FirstName nvarchar(100), MiddleName nvarchar(100), Surname nvarchar(100), KnownAs nvarchar(100), Phone nvarchar(50),
  Fax nvarchar(50), Mobile nvarchar(50), Company nvarchar(255), JobTitle nvarchar(100), Org1 nvarchar(100), Org2 nvarchar(100), Org3 nvarchar(100),
  EmployeeNumber nvarchar(50), Email nvarchar(255), NewNotification bit, ClosedNotification bit, PRIMARY KEY (HazardID, ContactSlotID))
CREATE TABLE tbl_HazardACL (HazardID int NOT NULL, SiteID int NOT NULL, RecNum int NOT NULL, SysReplication int, PRIMARY KEY (HazardID, SiteID, RecNum))
CREATE TABLE tbl_HazardSignOff (HazardID int NOT NULL, SiteID int, ContactSlotID int NOT NULL, SignOffUserID int, SignOffDate datetime,
  SignOff bit, Comments nvarchar(max), SysReplication int, PRIMARY KEY (HazardID, ContactSlotID))
CREATE TABLE tbl_HazardContactSettings (ContactSlotID int NOT NULL PRIMARY KEY, SiteID int, SystemLabel nvarchar(100), RecNum int,
  ASignOff bit, ANotification1 bit, ANotification2 bit, BSignOff bit, BNotification1 bit, BNotification2 bit, CSignOff bit, CNotification1 bit,
  CNotification2 bit, DSignOff bit, DNotification1 bit, DNotification2 bit, ESignOff bit, ENotification1 bit, ENotification2 bit, SysReplication int)

-- Incidents
CREATE TABLE tbl_Incidents (IncidentID int NOT NULL PRIMARY KEY, SiteID int, SysReplication int, DateEntered datetime, LastUpdated datetime,
  LoggedByID int, UpdatedByID int, ReferenceNum nvarchar(100), Description nvarchar(max), Details nvarchar(max), Location nvarchar(max),
  Witness nvarchar(max), IncidentDate datetime, ReportedDate datetime, ReportedBy nvarchar(255), ReportedByID int, ReceivedByID int,
  Outcome1 bit, Outcome2 bit, Outcome3 bit, Outcome4 bit, Outcome5 bit, Notifiable bit, ConsequenceID int, StatusID int, PriorityID int,
  DueDate datetime, OwnerID int, IncidentLocked int, SignOff int, DueDateNotification bit)
CREATE TABLE tbl_IncidentInvestigation (IncidentID int NOT NULL PRIMARY KEY, SiteID int, SysReplication int, InvestigationDate datetime,
  PrimaryInvestigatorID int, PrimaryInvestigator nvarchar(255), SecondaryInvestigatorID1 int, SecondaryInvestigator1 nvarchar(255),
  SecondaryInvestigatorID2 int, SecondaryInvestigator2 nvarchar(255), SecondaryInvestigatorID3 int, SecondaryInvestigator3 nvarchar(255),
  SecondaryInvestigatorID4 int, SecondaryInvestigator4 nvarchar(255), SecondaryInvestigatorID5 int, SecondaryInvestigator5 nvarchar(255),
  Question1 bit, Question3 bit, Question4 bit, Question5 bit, Question7Cbox1 bit, Question7Cbox2 bit, Question7Cbox3 bit,
  Question7List1 int, Question7List2 int, Question7List3 int, Question1Response nvarchar(max), Question2Response nvarchar(max),
  Question3Response nvarchar(max), Question4Response nvarchar(max), Question5Response nvarchar(max), Question6Response nvarchar(max))
CREATE TABLE tbl_IncidentContacts (IncidentID int NOT NULL, ContactSlotID int NOT NULL, SiteID int, SysReplication int, RecNum int,
  Title nvarchar(50), FirstName nvarchar(100), MiddleName nvarchar(100), Surname nvarchar(100), KnownAs nvarchar(100), Phone nvarchar(50),
  Fax nvarchar(50), Mobile nvarchar(50), Company nvarchar(255), JobTitle nvarchar(100), Org1 nvarchar(100), Org2 nvarchar(100), Org3 nvarchar(100),
  EmployeeNumber nvarchar(50), Email nvarchar(255), NewNotification bit, ClosedNotification bit, PRIMARY KEY (IncidentID, ContactSlotID))
CREATE TABLE tbl_IncidentACL (IncidentID int NOT NULL, SiteID int NOT NULL, RecNum int NOT NULL, SysReplication int, PRIMARY KEY (IncidentID, SiteID, RecNum))
CREATE TABLE tbl_IncidentSignOff (IncidentID int NOT NULL, SiteID int, ContactSlotID int NOT NULL, SignOffUserID int, SignOffDate datetime,
  SignOff bit, Comments nvarchar(max), SysReplication int, PRIMARY KEY (IncidentID, ContactSlotID))
CREATE TABLE tbl_IncidentContactSettings (ContactSlotID int NOT NULL PRIMARY KEY, SiteID int, SystemLabel nvarchar(100), RecNum int,
  ASignOff bit, ANotification1 bit, ANotification2 bit, BSignOff bit, BNotification1 bit, BNotification2 bit, CSignOff bit, CNotification1 bit,
  CNotification2 bit, DSignOff bit, DNotification1 bit, DNotification2 bit, ESignOff bit, ENotification1 bit, ENotification2 bit, SysReplication int)
CREATE TABLE tbl_IncidentHazards (IncidentID int NOT NULL, SiteID int NOT NULL, HazardID int NOT NULL, PRIMARY KEY (IncidentID, SiteID, HazardID))
CREATE TABLE tbl_IncidentType_NearMiss (IncidentTypeID int NOT NULL PRIMARY KEY, IncidentID int, SiteID int, SysReplication int,
  DateEntered datetime, LastUpdated datetime, LoggedByID int, UpdatedByID int, Notes nvarchar(max))
CREATE TABLE tbl_IncidentType_EquipmentDamage (IncidentTypeID int NOT NULL PRIMARY KEY, IncidentID int, SiteID int, SysReplication int,
  DateEntered datetime, LastUpdated datetime, LoggedByID int, UpdatedByID int, Notes nvarchar(max))
CREATE TABLE tbl_IncidentType_PropertyDamage (IncidentTypeID int NOT NULL PRIMARY KEY, IncidentID int, SiteID int, SysReplication int,
  DateEntered datetime, LastUpdated datetime, LoggedByID int, UpdatedByID int, Notes nvarchar(max))
CREATE TABLE tbl_IncidentType_EnvironmentalDamage (IncidentTypeID int NOT NULL PRIMARY KEY, IncidentID int, SiteID int, SysReplication int,
  DateEntered datetime, LastUpdated datetime, LoggedByID int, UpdatedByID int, Notes nvarchar(max))
CREATE TABLE tbl_IncidentType_InjuryIllness (IncidentTypeID int NOT NULL PRIMARY KEY, IncidentID int, SiteID int, SysReplication int,
  DateEntered datetime, LastUpdated datetime, LoggedByID int, UpdatedByID int, MedicalAttentionID int, NatureOfInjuryDiseaseID int,
  BodilyLocationID int, AgencyOfInjuryDiseaseID int, MechanismOfInjuryDiseaseID int, Notes nvarchar(max), AdditionalNotes nvarchar(max))

-- Actions, audit trail, attachments, mail
CREATE TABLE tbl_Actions (RecordActionID int NOT NULL PRIMARY KEY, ParentID int, ParentTypeID int, SiteID int, LoggedByID int,
  ActionTitle nvarchar(255), ActionDescription nvarchar(max), ActionTypeID int, ActionCustom1ID int, ActionCustom2ID int, ActionCustom3ID int,
  Notes nvarchar(max), ActionStatusID int, PercentComplete int, DateEntered datetime, LastUpdated datetime, DateStarted datetime,
  DueDate datetime, DateCompleted datetime, RiskID int, ActionCheck1 bit, Resolution nvarchar(max), AssignedToCompanyID int,
  AssignedToContactID int, AssignedToCompanyName nvarchar(255), AssignedToFirstName nvarchar(100), AssignedToLastName nvarchar(100),
  AssignedToEmail nvarchar(255), AssignedToUsername nvarchar(100), AssignedToPhone nvarchar(50), AssignedToDivision nvarchar(100),
  AssignedToDepartment nvarchar(100), AssignedToLocation nvarchar(100), AssignedToComputer nvarchar(100), SysReplication int)
CREATE TABLE tbl_ActionEscalations (RecordActionID int NOT NULL PRIMARY KEY, SiteID int, SysReplication int,
  Trigger1 datetime, Recipients1 nvarchar(max), TriggerStatus1 int, Trigger2 datetime, Recipients2 nvarchar(max), TriggerStatus2 int,
  Trigger3 datetime, Recipients3 nvarchar(max), TriggerStatus3 int, Trigger4 datetime, Recipients4 nvarchar(max), TriggerStatus4 int,
  Trigger5 datetime, Recipients5 nvarchar(max), TriggerStatus5 int)
CREATE TABLE tbl_RecordAudit (ActionCount int NOT NULL PRIMARY KEY, ParentID int, ParentTypeID int, LinkID int, SiteID int, ActionID int,
  ActionDate datetime, LoggedByID int, Description nvarchar(max), MailFrom nvarchar(255), MailTo nvarchar(max), MailCc nvarchar(max),
  MailBcc nvarchar(max), Headers nvarchar(max), Subject nvarchar(500), Notes nvarchar(max), PerformedOn datetime, TimeWorked int,
  ResUserID int, SendMail bit, IsUnread bit, SysReplication int)
CREATE TABLE tbl_RecordAuditAttach (ParentID int, ParentTypeID int, ActionCount int, SeqNum int, FileName nvarchar(250), FileSize int,
  FileObject image, UpdateGUID uniqueidentifier, SiteID int, SysReplication int)
CREATE TABLE tbl_CallAuditAttach (CallID int, ActionCount int, SeqNum int, FileName nvarchar(250), FileSize int, FileObject image,
  UpdateGUID uniqueidentifier, SiteID int, SysReplication int)
CREATE TABLE tbl_Mailbox (MailID int NOT NULL PRIMARY KEY, SiteID int, SysReplication int, DateEntered datetime, LastUpdated datetime,
  LoggedByID int, UpdatedByID int, MailFrom nvarchar(255), MailTo nvarchar(max), MailCc nvarchar(max), MailBcc nvarchar(max),
  Headers nvarchar(max), Subject nvarchar(500), Body nvarchar(max), IsUnread bit)

-- Assets
CREATE TABLE tbl_AssetTypes (AssetTypeID int NOT NULL PRIMARY KEY, AssetType nvarchar(100))
CREATE TABLE tbl_AssetStatus (AssetStatusID int NOT NULL PRIMARY KEY, AssetStatus nvarchar(100))
CREATE TABLE tbl_AssetManufacturer (AssetManufacturerID int NOT NULL PRIMARY KEY, AssetManufacturer nvarchar(100))
CREATE TABLE tbl_AssetWarrantyTypes (WarrantyTypeID int NOT NULL PRIMARY KEY, WarrantyType nvarchar(100))
CREATE TABLE tbl_Assets (AssetID int IDENTITY(1,1) NOT NULL PRIMARY KEY, AssetPID int, AssetTypeID int, AssetManufacturerID int,
  AssetStatusID int, WarrantyTypeID int, SupplierID int, SolToID int, CompanyID int, ContactID int, AssetDisplayID nvarchar(100),
  ComputerName nvarchar(100), SerialNumber nvarchar(100), Model nvarchar(100), AssetTag nvarchar(100), AssetLocation nvarchar(255),
  Configuration nvarchar(max), PurchaseInvoice nvarchar(100), SaleInvoice nvarchar(100), WarrantyDetails nvarchar(max),
  LeasedFrom nvarchar(255), LeaseSchedule nvarchar(255), Supplier nvarchar(255), SoldTo nvarchar(255), Title nvarchar(50),
  Company nvarchar(255), FirstName nvarchar(100), MiddleName nvarchar(100), Surname nvarchar(100), KnownAs nvarchar(100),
  Position nvarchar(100), Division nvarchar(100), BDepartment nvarchar(100), Location nvarchar(100), Phone nvarchar(50), Fax nvarchar(50),
  Mobile nvarchar(50), Email nvarchar(255), Notes nvarchar(max), IsComputer bit, IsUnderWarranty bit, PurchaseDate datetime,
  SaleDate datetime, WarrantyStartDate datetime, WarrantyExpiryDate datetime, LeaseStartDate datetime, LeaseExpiryDate datetime,
  PurchasePrice float, SalePrice float, CurrentValue float, TotalServiceCost float, TotalDepreciation float,
  SiteID int, SysReplication int, DateEntered datetime, LastUpdated datetime)
CREATE TABLE tbl_RecordAssets (RecordID int NOT NULL, RecordTypeID int NOT NULL, AssetID int NOT NULL, SiteID int, Removed bit,
  SysReplication int, PRIMARY KEY (RecordID, RecordTypeID, AssetID))

-- Knowledge base, news, events, reports
CREATE TABLE tbl_kbarticles (ArticleID int NOT NULL PRIMARY KEY, ArticleNum nvarchar(50), ArticleTitle nvarchar(255), KBID int,
  RecordTypeID int, CategoryID int, ArticleDate datetime, ArticleUpdate datetime, ArticleGroup1 nvarchar(255),
  ArticleGroup2 nvarchar(255), ArticleGroup3 nvarchar(255), ArticleGroup4 nvarchar(255), ArticleGroup5 nvarchar(255),
  Section1 nvarchar(max), Section2 nvarchar(max), Section3 nvarchar(max), Section4 nvarchar(max), Section5 nvarchar(max),
  Section6 nvarchar(max), Section7 nvarchar(max))
CREATE TABLE tbl_kbcategory (KBID int NOT NULL, CategoryID int NOT NULL, CategoryTitle nvarchar(100), CategoryDesc nvarchar(255),
  PRIMARY KEY (KBID, CategoryID))
CREATE TABLE tbl_kbsections (KBID int NOT NULL, SectionID int NOT NULL, Section1 nvarchar(100), Section2 nvarchar(100), Section3 nvarchar(100),
  Section4 nvarchar(100), Section5 nvarchar(100), Section6 nvarchar(100), Section7 nvarchar(100), PRIMARY KEY (KBID, SectionID))
CREATE TABLE tbl_kbcounters (RecID int NOT NULL PRIMARY KEY, ArticleCount int)
CREATE TABLE tbl_kblog (ArticleID int NOT NULL PRIMARY KEY, ArticleHits int, ArticleYes int, ArticleNo int, ArticleDNA int)
CREATE TABLE tbl_HotNewsCategories (CategoryID int NOT NULL PRIMARY KEY, CategoryTitle nvarchar(100))
CREATE TABLE tbl_HotNews (NewsID int IDENTITY(1,1) NOT NULL PRIMARY KEY, DateEntered datetime, LastEdit datetime, NewsStartDate datetime,
  NewsEndDate datetime, NewsTitle nvarchar(255), RecordTypeID int, CategoryID int, NewsItem nvarchar(max), NewsPublish bit)
CREATE TABLE tbl_HotNewsPublishing (NewsID int NOT NULL, RecordTypeID int NOT NULL, PRIMARY KEY (NewsID, RecordTypeID))
CREATE TABLE tbl_EventCategories (CategoryID int NOT NULL PRIMARY KEY, CategoryTitle nvarchar(100), CategoryDesc nvarchar(255))
CREATE TABLE tbl_Events (EventID int IDENTITY(1,1) NOT NULL PRIMARY KEY, DateEntered datetime, LastUpdated datetime, EventStartDate datetime,
  EventEndDate datetime, EventTitle nvarchar(255), RecordTypeID int, CategoryID int, EventItem nvarchar(max), EventPublish bit)
CREATE TABLE tbl_EventPublishing (EventID int NOT NULL, RecordTypeID int NOT NULL, PRIMARY KEY (EventID, RecordTypeID))
CREATE TABLE tbl_EventQueuePublishing (EventID int NOT NULL, QueueID int NOT NULL, PRIMARY KEY (EventID, QueueID))
CREATE TABLE tbl_Reports (ReportID int IDENTITY(1,1) NOT NULL PRIMARY KEY, ReportName nvarchar(255), DateEntered datetime, LastUpdated datetime,
  Description nvarchar(max), Report nvarchar(max), Security int, Status bit)
GO

-- The calendar's event search reads the events under this name
CREATE VIEW tbl_EventCalendar AS
SELECT e.EventID, e.EventTitle, N'' AS EventSummary, N'' AS EventLocation, e.EventItem AS EventDetails, N'' AS EventLink,
  N'' AS EventEmail, N'' AS EventContact, e.CategoryID, c.CategoryTitle, e.RecordTypeID,
  (SELECT t.RecordType FROM tbl_RecordTypes t WHERE t.RecordTypeID = e.RecordTypeID) AS RecordType,
  e.EventStartDate, e.EventEndDate, e.EventPublish, e.DateEntered, e.LastUpdated
FROM tbl_Events e LEFT OUTER JOIN tbl_EventCategories c ON e.CategoryID = c.CategoryID
GO

-- Next ids, handed out from the counters in tbl_Counters row 1
CREATE PROCEDURE sp_GetNextHazardID @HazardID int OUTPUT AS
SET NOCOUNT ON
UPDATE tbl_Counters SET HazardID = HazardID + 1 WHERE RecID = 1
SELECT @HazardID = HazardID FROM tbl_Counters WHERE RecID = 1
GO
CREATE PROCEDURE sp_GetNextIncidentID @IncidentID int OUTPUT AS
SET NOCOUNT ON
UPDATE tbl_Counters SET IncidentID = IncidentID + 1 WHERE RecID = 1
SELECT @IncidentID = IncidentID FROM tbl_Counters WHERE RecID = 1
GO
CREATE PROCEDURE sp_GetNextMailID @MailID int OUTPUT AS
SET NOCOUNT ON
UPDATE tbl_Counters SET MailID = MailID + 1 WHERE RecID = 1
SELECT @MailID = MailID FROM tbl_Counters WHERE RecID = 1
GO
CREATE PROCEDURE sp_GetNextIncidentTypeID @IncidentTypeID int OUTPUT AS
SET NOCOUNT ON
UPDATE tbl_Counters SET IncidentTypeID = IncidentTypeID + 1 WHERE RecID = 1
SELECT @IncidentTypeID = IncidentTypeID FROM tbl_Counters WHERE RecID = 1
GO
-- Used both for action ids and for audit ActionCounts
CREATE PROCEDURE sp_GetNextRecordActionID @RecordActionID int OUTPUT AS
SET NOCOUNT ON
UPDATE tbl_Counters SET RecordActionID = RecordActionID + 1 WHERE RecID = 1
SELECT @RecordActionID = RecordActionID FROM tbl_Counters WHERE RecID = 1
GO
-- SystemTools negates it, so staged attachments carry ActionCount -1, -2, ... until committed
CREATE PROCEDURE sp_GetTempAttachmentCount @TempAttachmentCount int OUTPUT AS
SET NOCOUNT ON
UPDATE tbl_Counters SET TempAttachmentCount = TempAttachmentCount + 1 WHERE RecID = 1
SELECT @TempAttachmentCount = TempAttachmentCount FROM tbl_Counters WHERE RecID = 1
GO
CREATE PROCEDURE sp_guidgen1 @myid uniqueidentifier OUTPUT AS
SET NOCOUNT ON
SET @myid = NEWID()
GO

-- hazards.aspx list. Keys: 0 = any; user = owner, key1 = priority, key2 = received by, key3 = hazard type.
-- @ReqStatusID 100 = all. @SortBy: 1 HazardID, 2 ReferenceNum, 3 Status, 4 Description, 5 HazardDate,
-- 6 HazardType, 7 Owner, 8 DueDate, 9 DateEntered. @SortOrder 1 = descending, 0 = ascending.
CREATE PROCEDURE sp_Get_Hazards_By_Page @ReqUserID int, @ReqKey1ID int, @ReqKey2ID int, @ReqKey3ID int, @ReqStatusID int,
  @SortBy int, @SortOrder int, @CurrentPage int, @PageSize int, @TotalRecords int OUTPUT AS
SET NOCOUNT ON
DECLARE @First int
IF @PageSize IS NULL OR @PageSize < 1 SET @PageSize = 10
IF @CurrentPage IS NULL OR @CurrentPage < 1 SET @CurrentPage = 1
SET @First = (@CurrentPage - 1) * @PageSize
SELECT @TotalRecords = COUNT(*) FROM tbl_Hazards h
WHERE (@ReqUserID = 0 OR h.OwnerID = @ReqUserID) AND (@ReqKey1ID = 0 OR h.PriorityID = @ReqKey1ID)
  AND (@ReqKey2ID = 0 OR h.ReceivedByID = @ReqKey2ID) AND (@ReqKey3ID = 0 OR h.HazardTypeID = @ReqKey3ID)
  AND (@ReqStatusID = 100 OR h.StatusID = @ReqStatusID)
SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY
    CASE WHEN @SortOrder = 0 THEN CASE @SortBy WHEN 2 THEN d.ReferenceNum WHEN 3 THEN d.Status WHEN 4 THEN d.Description WHEN 6 THEN d.HazardType WHEN 7 THEN d.OwnerLN END END,
    CASE WHEN @SortOrder = 0 THEN CASE @SortBy WHEN 5 THEN d.HazardDate WHEN 8 THEN d.DueDate WHEN 9 THEN d.DateEntered END END,
    CASE WHEN @SortOrder = 0 THEN d.HazardID END,
    CASE WHEN @SortOrder <> 0 THEN CASE @SortBy WHEN 2 THEN d.ReferenceNum WHEN 3 THEN d.Status WHEN 4 THEN d.Description WHEN 6 THEN d.HazardType WHEN 7 THEN d.OwnerLN END END DESC,
    CASE WHEN @SortOrder <> 0 THEN CASE @SortBy WHEN 5 THEN d.HazardDate WHEN 8 THEN d.DueDate WHEN 9 THEN d.DateEntered END END DESC,
    CASE WHEN @SortOrder <> 0 THEN d.HazardID END DESC) AS RowNum, d.*
  FROM (SELECT h.HazardID, h.SiteID, h.ReferenceNum, h.Description, h.HazardDate, h.DateEntered, h.LastUpdated, h.DueDate, h.StatusID,
      (SELECT s.Status FROM tbl_Status s WHERE s.StatusID = h.StatusID) AS Status, h.PriorityID, h.HazardTypeID,
      (SELECT t.HazardType FROM tbl_HazardType t WHERE t.HazardTypeID = h.HazardTypeID) AS HazardType, h.LocationID,
      (SELECT l.Location FROM tbl_Location l WHERE l.LocationID = h.LocationID) AS Location, h.OwnerID,
      (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = h.OwnerID) AS OwnerFN,
      (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = h.OwnerID) AS OwnerLN, h.LoggedByID,
      (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = h.LoggedByID) AS LoggedFN,
      (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = h.LoggedByID) AS LoggedLN, h.HazardLocked,
      (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = h.HazardLocked) AS LOCKFN,
      (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = h.HazardLocked) AS LOCKLN, h.SignOff,
      (SELECT COUNT(*) FROM tbl_RecordAudit a WHERE a.ParentID = h.HazardID AND a.ParentTypeID = 1 AND a.ActionID = 114 AND a.IsUnread = 1) AS NumEmails,
      (SELECT COUNT(*) FROM tbl_Actions x WHERE x.ParentID = h.HazardID AND x.ParentTypeID = 1) AS NumActions,
      (SELECT COUNT(*) FROM tbl_RecordAuditAttach f WHERE f.ParentID = h.HazardID AND f.ParentTypeID = 1) AS NumAtt
    FROM tbl_Hazards h
    WHERE (@ReqUserID = 0 OR h.OwnerID = @ReqUserID) AND (@ReqKey1ID = 0 OR h.PriorityID = @ReqKey1ID)
      AND (@ReqKey2ID = 0 OR h.ReceivedByID = @ReqKey2ID) AND (@ReqKey3ID = 0 OR h.HazardTypeID = @ReqKey3ID)
      AND (@ReqStatusID = 100 OR h.StatusID = @ReqStatusID)) AS d) AS p
WHERE p.RowNum > @First AND p.RowNum <= @First + @PageSize
ORDER BY p.RowNum
GO

-- incidents.aspx list. Keys: 0 = any; user = owner, key1 = priority, key2 = received by, key3 = consequence.
-- @ReqStatusID 100 = all. @SortBy: 1 IncidentID, 2 ReferenceNum, 3 DueDate, 4 Status, 5 Description,
-- 6 IncidentDate, 7 Owner, 8 DateEntered. @SortOrder 1 = descending, 0 = ascending.
CREATE PROCEDURE sp_Get_Incidents_By_Page @ReqUserID int, @ReqKey1ID int, @ReqKey2ID int, @ReqKey3ID int, @ReqStatusID int,
  @SortBy int, @SortOrder int, @CurrentPage int, @PageSize int, @TotalRecords int OUTPUT AS
SET NOCOUNT ON
DECLARE @First int
IF @PageSize IS NULL OR @PageSize < 1 SET @PageSize = 10
IF @CurrentPage IS NULL OR @CurrentPage < 1 SET @CurrentPage = 1
SET @First = (@CurrentPage - 1) * @PageSize
SELECT @TotalRecords = COUNT(*) FROM tbl_Incidents i
WHERE (@ReqUserID = 0 OR i.OwnerID = @ReqUserID) AND (@ReqKey1ID = 0 OR i.PriorityID = @ReqKey1ID)
  AND (@ReqKey2ID = 0 OR i.ReceivedByID = @ReqKey2ID) AND (@ReqKey3ID = 0 OR i.ConsequenceID = @ReqKey3ID)
  AND (@ReqStatusID = 100 OR i.StatusID = @ReqStatusID)
SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY
    CASE WHEN @SortOrder = 0 THEN CASE @SortBy WHEN 2 THEN d.ReferenceNum WHEN 4 THEN d.Status WHEN 5 THEN d.Description WHEN 7 THEN d.OwnerLN END END,
    CASE WHEN @SortOrder = 0 THEN CASE @SortBy WHEN 3 THEN d.DueDate WHEN 6 THEN d.IncidentDate WHEN 8 THEN d.DateEntered END END,
    CASE WHEN @SortOrder = 0 THEN d.IncidentID END,
    CASE WHEN @SortOrder <> 0 THEN CASE @SortBy WHEN 2 THEN d.ReferenceNum WHEN 4 THEN d.Status WHEN 5 THEN d.Description WHEN 7 THEN d.OwnerLN END END DESC,
    CASE WHEN @SortOrder <> 0 THEN CASE @SortBy WHEN 3 THEN d.DueDate WHEN 6 THEN d.IncidentDate WHEN 8 THEN d.DateEntered END END DESC,
    CASE WHEN @SortOrder <> 0 THEN d.IncidentID END DESC) AS RowNum, d.*
  FROM (SELECT i.IncidentID, i.SiteID, i.ReferenceNum, i.Description, i.Location, i.IncidentDate, i.DateEntered, i.LastUpdated, i.DueDate,
      i.StatusID, (SELECT s.Status FROM tbl_Status s WHERE s.StatusID = i.StatusID) AS Status, i.PriorityID, i.ConsequenceID,
      (SELECT q.ConsequenceDescriptor FROM tbl_Consequence q WHERE q.ConsequenceID = i.ConsequenceID) AS Consequence, i.ReceivedByID,
      (SELECT r.ReceivedBy FROM tbl_ReceivedBy r WHERE r.ReceivedByID = i.ReceivedByID) AS ReceivedBy, i.OwnerID,
      (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = i.OwnerID) AS OwnerFN,
      (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = i.OwnerID) AS OwnerLN, i.LoggedByID,
      (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = i.LoggedByID) AS LoggedFN,
      (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = i.LoggedByID) AS LoggedLN, i.IncidentLocked,
      (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = i.IncidentLocked) AS LOCKFN,
      (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = i.IncidentLocked) AS LOCKLN, i.SignOff,
      (SELECT COUNT(*) FROM tbl_RecordAudit a WHERE a.ParentID = i.IncidentID AND a.ParentTypeID = 2 AND a.ActionID = 239 AND a.IsUnread = 1) AS NumEmails,
      (SELECT COUNT(*) FROM tbl_Actions x WHERE x.ParentID = i.IncidentID AND x.ParentTypeID = 2) AS NumActions,
      (SELECT COUNT(*) FROM tbl_RecordAuditAttach f WHERE f.ParentID = i.IncidentID AND f.ParentTypeID = 2) AS NumAtt
    FROM tbl_Incidents i
    WHERE (@ReqUserID = 0 OR i.OwnerID = @ReqUserID) AND (@ReqKey1ID = 0 OR i.PriorityID = @ReqKey1ID)
      AND (@ReqKey2ID = 0 OR i.ReceivedByID = @ReqKey2ID) AND (@ReqKey3ID = 0 OR i.ConsequenceID = @ReqKey3ID)
      AND (@ReqStatusID = 100 OR i.StatusID = @ReqStatusID)) AS d) AS p
WHERE p.RowNum > @First AND p.RowNum <= @First + @PageSize
ORDER BY p.RowNum
GO

-- search.aspx, hazards. @Filter is the page's OR'ed "Column Like '%word%'" fragment over tbl_Hazards columns.
-- @ReqStatusID 100 = current (not closed 3 or cancelled 6), 101 = any. @DateMode 1 logged, 2 due, 3 hazard date;
-- @StartDate/@EndDate bound it by day when given. Sort ids and order as sp_Get_Hazards_By_Page.
CREATE PROCEDURE sp_Hazard_Search_By_Page @Filter nvarchar(max), @ReqStatusID int, @SortBy int, @SortOrder int, @CurrentPage int,
  @PageSize int, @DateMode int, @StartDate nvarchar(50), @EndDate nvarchar(50), @TotalRecords int OUTPUT AS
SET NOCOUNT ON
DECLARE @Where nvarchar(max), @Sql nvarchar(max), @DateCol nvarchar(50), @Order nvarchar(200), @Dir nvarchar(5), @First int, @Last int
IF @PageSize IS NULL OR @PageSize < 1 SET @PageSize = 10
IF @CurrentPage IS NULL OR @CurrentPage < 1 SET @CurrentPage = 1
SET @First = (@CurrentPage - 1) * @PageSize
SET @Last = @First + @PageSize
SET @Where = N' WHERE (1 = 1)'
IF ISNULL(@Filter, N'') <> N'' SET @Where = N' WHERE (' + @Filter + N')'
IF @ReqStatusID = 100 SET @Where = @Where + N' AND h.StatusID NOT IN (3, 6)'
ELSE IF @ReqStatusID <> 101 SET @Where = @Where + N' AND h.StatusID = @StatusID'
SET @DateCol = CASE @DateMode WHEN 2 THEN N'h.DueDate' WHEN 3 THEN N'h.HazardDate' ELSE N'h.DateEntered' END
IF ISNULL(@StartDate, N'') <> N'' SET @Where = @Where + N' AND DATEDIFF(day, @StartDate, ' + @DateCol + N') >= 0'
IF ISNULL(@EndDate, N'') <> N'' SET @Where = @Where + N' AND DATEDIFF(day, ' + @DateCol + N', @EndDate) >= 0'
SET @Dir = CASE WHEN @SortOrder = 0 THEN N' ASC' ELSE N' DESC' END
SET @Order = CASE @SortBy WHEN 2 THEN N'd.ReferenceNum' WHEN 3 THEN N'd.Status' WHEN 4 THEN N'd.Description' WHEN 5 THEN N'd.HazardDate'
  WHEN 6 THEN N'd.HazardType' WHEN 7 THEN N'd.OwnerLN' WHEN 8 THEN N'd.DueDate' WHEN 9 THEN N'd.DateEntered' ELSE N'd.HazardID' END
SET @Order = @Order + @Dir + N', d.HazardID' + @Dir
SET @Sql = N'SELECT @Total = COUNT(*) FROM tbl_Hazards h' + @Where
EXEC sp_executesql @Sql, N'@StatusID int, @StartDate nvarchar(50), @EndDate nvarchar(50), @Total int OUTPUT',
  @StatusID = @ReqStatusID, @StartDate = @StartDate, @EndDate = @EndDate, @Total = @TotalRecords OUTPUT
SET @Sql = N'SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY ' + @Order + N') AS RowNum, d.* FROM (
  SELECT h.HazardID, h.SiteID, h.ReferenceNum, h.Description, h.HazardDate, h.DateEntered, h.LastUpdated, h.DueDate, h.StatusID,
    (SELECT s.Status FROM tbl_Status s WHERE s.StatusID = h.StatusID) AS Status, h.PriorityID, h.HazardTypeID,
    (SELECT t.HazardType FROM tbl_HazardType t WHERE t.HazardTypeID = h.HazardTypeID) AS HazardType, h.OwnerID,
    (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = h.OwnerID) AS OwnerFN,
    (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = h.OwnerID) AS OwnerLN, h.HazardLocked,
    (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = h.HazardLocked) AS LOCKFN,
    (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = h.HazardLocked) AS LOCKLN, h.SignOff,
    (SELECT COUNT(*) FROM tbl_RecordAudit a WHERE a.ParentID = h.HazardID AND a.ParentTypeID = 1 AND a.ActionID = 114 AND a.IsUnread = 1) AS NumEmails,
    (SELECT COUNT(*) FROM tbl_Actions x WHERE x.ParentID = h.HazardID AND x.ParentTypeID = 1) AS NumActions,
    (SELECT COUNT(*) FROM tbl_RecordAuditAttach f WHERE f.ParentID = h.HazardID AND f.ParentTypeID = 1) AS NumAtt
  FROM tbl_Hazards h' + @Where + N') AS d) AS p WHERE p.RowNum > @First AND p.RowNum <= @Last ORDER BY p.RowNum'
EXEC sp_executesql @Sql, N'@StatusID int, @StartDate nvarchar(50), @EndDate nvarchar(50), @First int, @Last int',
  @StatusID = @ReqStatusID, @StartDate = @StartDate, @EndDate = @EndDate, @First = @First, @Last = @Last
GO

-- search.aspx, incidents: as sp_Hazard_Search_By_Page over tbl_Incidents (@DateMode 3 = incident date);
-- sort ids as sp_Get_Incidents_By_Page.
CREATE PROCEDURE sp_Incident_Search_By_Page @Filter nvarchar(max), @ReqStatusID int, @SortBy int, @SortOrder int, @CurrentPage int,
  @PageSize int, @DateMode int, @StartDate nvarchar(50), @EndDate nvarchar(50), @TotalRecords int OUTPUT AS
SET NOCOUNT ON
DECLARE @Where nvarchar(max), @Sql nvarchar(max), @DateCol nvarchar(50), @Order nvarchar(200), @Dir nvarchar(5), @First int, @Last int
IF @PageSize IS NULL OR @PageSize < 1 SET @PageSize = 10
IF @CurrentPage IS NULL OR @CurrentPage < 1 SET @CurrentPage = 1
SET @First = (@CurrentPage - 1) * @PageSize
SET @Last = @First + @PageSize
SET @Where = N' WHERE (1 = 1)'
IF ISNULL(@Filter, N'') <> N'' SET @Where = N' WHERE (' + @Filter + N')'
IF @ReqStatusID = 100 SET @Where = @Where + N' AND i.StatusID NOT IN (3, 6)'
ELSE IF @ReqStatusID <> 101 SET @Where = @Where + N' AND i.StatusID = @StatusID'
SET @DateCol = CASE @DateMode WHEN 2 THEN N'i.DueDate' WHEN 3 THEN N'i.IncidentDate' ELSE N'i.DateEntered' END
IF ISNULL(@StartDate, N'') <> N'' SET @Where = @Where + N' AND DATEDIFF(day, @StartDate, ' + @DateCol + N') >= 0'
IF ISNULL(@EndDate, N'') <> N'' SET @Where = @Where + N' AND DATEDIFF(day, ' + @DateCol + N', @EndDate) >= 0'
SET @Dir = CASE WHEN @SortOrder = 0 THEN N' ASC' ELSE N' DESC' END
SET @Order = CASE @SortBy WHEN 2 THEN N'd.ReferenceNum' WHEN 3 THEN N'd.DueDate' WHEN 4 THEN N'd.Status' WHEN 5 THEN N'd.Description'
  WHEN 6 THEN N'd.IncidentDate' WHEN 7 THEN N'd.OwnerLN' WHEN 8 THEN N'd.DateEntered' ELSE N'd.IncidentID' END
SET @Order = @Order + @Dir + N', d.IncidentID' + @Dir
SET @Sql = N'SELECT @Total = COUNT(*) FROM tbl_Incidents i' + @Where
EXEC sp_executesql @Sql, N'@StatusID int, @StartDate nvarchar(50), @EndDate nvarchar(50), @Total int OUTPUT',
  @StatusID = @ReqStatusID, @StartDate = @StartDate, @EndDate = @EndDate, @Total = @TotalRecords OUTPUT
SET @Sql = N'SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY ' + @Order + N') AS RowNum, d.* FROM (
  SELECT i.IncidentID, i.SiteID, i.ReferenceNum, i.Description, i.Location, i.IncidentDate, i.DateEntered, i.LastUpdated, i.DueDate,
    i.StatusID, (SELECT s.Status FROM tbl_Status s WHERE s.StatusID = i.StatusID) AS Status, i.PriorityID, i.ConsequenceID,
    (SELECT q.ConsequenceDescriptor FROM tbl_Consequence q WHERE q.ConsequenceID = i.ConsequenceID) AS Consequence, i.OwnerID,
    (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = i.OwnerID) AS OwnerFN,
    (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = i.OwnerID) AS OwnerLN, i.IncidentLocked,
    (SELECT c.FirstName FROM tbl_Contacts c WHERE c.RecNum = i.IncidentLocked) AS LOCKFN,
    (SELECT c.Surname FROM tbl_Contacts c WHERE c.RecNum = i.IncidentLocked) AS LOCKLN, i.SignOff,
    (SELECT COUNT(*) FROM tbl_RecordAudit a WHERE a.ParentID = i.IncidentID AND a.ParentTypeID = 2 AND a.ActionID = 239 AND a.IsUnread = 1) AS NumEmails,
    (SELECT COUNT(*) FROM tbl_Actions x WHERE x.ParentID = i.IncidentID AND x.ParentTypeID = 2) AS NumActions,
    (SELECT COUNT(*) FROM tbl_RecordAuditAttach f WHERE f.ParentID = i.IncidentID AND f.ParentTypeID = 2) AS NumAtt
  FROM tbl_Incidents i' + @Where + N') AS d) AS p WHERE p.RowNum > @First AND p.RowNum <= @Last ORDER BY p.RowNum'
EXEC sp_executesql @Sql, N'@StatusID int, @StartDate nvarchar(50), @EndDate nvarchar(50), @First int, @Last int',
  @StatusID = @ReqStatusID, @StartDate = @StartDate, @EndDate = @EndDate, @First = @First, @Last = @Last
GO

-- asset_search.aspx. @Filter is the page's OR'ed "tbl_Assets.Column Like 'word%'" fragment. @ReqStatusID 100 or 101 = any.
-- @SortBy: 1 AssetDisplayID, 2 AssetType, 3 Model, 4 ComputerName, 5 SerialNumber, 6 AssignedTo, 7 Division (SysLabel28),
-- 8 BDepartment (SysLabel29), 9 Location (SysLabel30), 10 AssetStatus. @SortOrder 1 = ascending, 0 = descending.
CREATE PROCEDURE sp_Asset_Search_By_Page @Filter nvarchar(max), @ReqStatusID int, @SortBy int, @SortOrder int, @CurrentPage int,
  @PageSize int, @TotalRecords int OUTPUT AS
SET NOCOUNT ON
DECLARE @Where nvarchar(max), @Sql nvarchar(max), @Order nvarchar(200), @Dir nvarchar(5), @First int, @Last int
IF @PageSize IS NULL OR @PageSize < 1 SET @PageSize = 10
IF @CurrentPage IS NULL OR @CurrentPage < 1 SET @CurrentPage = 1
SET @First = (@CurrentPage - 1) * @PageSize
SET @Last = @First + @PageSize
SET @Where = N' WHERE (1 = 1)'
IF ISNULL(@Filter, N'') <> N'' SET @Where = N' WHERE (' + @Filter + N')'
IF @ReqStatusID NOT IN (100, 101) SET @Where = @Where + N' AND tbl_Assets.AssetStatusID = @StatusID'
SET @Dir = CASE WHEN @SortOrder = 1 THEN N' ASC' ELSE N' DESC' END
SET @Order = CASE @SortBy WHEN 2 THEN N'd.AssetType' WHEN 3 THEN N'd.Model' WHEN 4 THEN N'd.ComputerName' WHEN 5 THEN N'd.SerialNumber'
  WHEN 6 THEN N'd.AssignedTo' WHEN 7 THEN N'd.Division' WHEN 8 THEN N'd.BDepartment' WHEN 9 THEN N'd.Location'
  WHEN 10 THEN N'd.AssetStatus' ELSE N'd.AssetDisplayID' END
SET @Order = @Order + @Dir + N', d.AssetID' + @Dir
SET @Sql = N'SELECT @Total = COUNT(*) FROM tbl_Assets' + @Where
EXEC sp_executesql @Sql, N'@StatusID int, @Total int OUTPUT', @StatusID = @ReqStatusID, @Total = @TotalRecords OUTPUT
SET @Sql = N'SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY ' + @Order + N') AS RowNum, d.* FROM (
  SELECT tbl_Assets.AssetID, tbl_Assets.AssetDisplayID, tbl_Assets.AssetTypeID,
    (SELECT t.AssetType FROM tbl_AssetTypes t WHERE t.AssetTypeID = tbl_Assets.AssetTypeID) AS AssetType,
    tbl_Assets.Model, tbl_Assets.ComputerName, tbl_Assets.SerialNumber, tbl_Assets.AssetTag, tbl_Assets.FirstName, tbl_Assets.Surname,
    ISNULL(tbl_Assets.FirstName, N'''') + N'' '' + ISNULL(tbl_Assets.Surname, N'''') AS AssignedTo, tbl_Assets.Division,
    tbl_Assets.BDepartment, tbl_Assets.Location, tbl_Assets.AssetStatusID,
    (SELECT s.AssetStatus FROM tbl_AssetStatus s WHERE s.AssetStatusID = tbl_Assets.AssetStatusID) AS AssetStatus, tbl_Assets.LastUpdated
  FROM tbl_Assets' + @Where + N') AS d) AS p WHERE p.RowNum > @First AND p.RowNum <= @Last ORDER BY p.RowNum'
EXEC sp_executesql @Sql, N'@StatusID int, @First int, @Last int', @StatusID = @ReqStatusID, @First = @First, @Last = @Last
GO

-- CalendarModule event search. @ReqCriteria is the page's " Where ..." fragment over tbl_EventCalendar, or empty.
-- @SortBy: 1 EventID, 2 EventTitle, 3 CategoryTitle, 4 EventStartDate, 5 EventEndDate, 6 RecordType.
-- @SortOrder -1 = descending, otherwise ascending.
CREATE PROCEDURE sp_Get_Events_By_Page @ReqCriteria nvarchar(max), @SortBy int, @SortOrder int, @CurrentPage int, @PageSize int,
  @TotalRecords int OUTPUT AS
SET NOCOUNT ON
DECLARE @Sql nvarchar(max), @Order nvarchar(200), @Dir nvarchar(5), @First int, @Last int
IF @PageSize IS NULL OR @PageSize < 1 SET @PageSize = 10
IF @CurrentPage IS NULL OR @CurrentPage < 1 SET @CurrentPage = 1
SET @First = (@CurrentPage - 1) * @PageSize
SET @Last = @First + @PageSize
SET @Dir = CASE WHEN @SortOrder = -1 THEN N' DESC' ELSE N' ASC' END
SET @Order = CASE @SortBy WHEN 2 THEN N'EventTitle' WHEN 3 THEN N'CategoryTitle' WHEN 4 THEN N'EventStartDate'
  WHEN 5 THEN N'EventEndDate' WHEN 6 THEN N'RecordType' ELSE N'EventID' END
SET @Order = @Order + @Dir + N', EventID' + @Dir
SET @Sql = N'SELECT @Total = COUNT(*) FROM tbl_EventCalendar ' + ISNULL(@ReqCriteria, N'')
EXEC sp_executesql @Sql, N'@Total int OUTPUT', @Total = @TotalRecords OUTPUT
SET @Sql = N'SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY ' + @Order + N') AS RowNum, EventID, EventTitle, CategoryID, CategoryTitle,
  RecordTypeID, RecordType, EventStartDate, EventEndDate, EventPublish, EventDetails FROM tbl_EventCalendar ' + ISNULL(@ReqCriteria, N'')
  + N') AS p WHERE p.RowNum > @First AND p.RowNum <= @Last ORDER BY p.RowNum'
EXEC sp_executesql @Sql, N'@First int, @Last int', @First = @First, @Last = @Last
GO

-- Seed data
INSERT INTO tbl_Counters (RecID, HazardID, IncidentID, MailID, IncidentTypeID, RecordActionID, TempAttachmentCount, CallID, UnmanagedContacts)
VALUES (1, 0, 0, 0, 0, 0, 0, 0, 0)
INSERT INTO tbl_ServiceState (RecID, MelleRio, ValreRa) VALUES (1, NULL, NULL)
INSERT INTO tbl_POP3 (POP3ID, POP3Server, POP3Profile, POP3Password, Status) VALUES (1, N'127.0.0.1', N'mellerio', N'mellerio', 1)
INSERT INTO tbl_kbcounters (RecID, ArticleCount) VALUES (1, 0)
INSERT INTO tbl_Contacts (RecNum, CID, SiteID, DateEntered, LastUpdated, Username, Password, Title, FirstName, MiddleName, Surname, KnownAs,
  JobTitle, Company, BEmail, Status, IsUser, IsAdministrator, LogonStatus, CanRunReports, CanRunAdminReports, bCustom1, bCustom2, bCustom3, SysReplication)
VALUES (1, 1, 1, GETDATE(), GETDATE(), N'admin', N'admin', N'', N'System', N'', N'Administrator', N'Admin',
  N'Administrator', N'', N'admin@localhost', 1, 1, 1, 1, 1, 1, 0, 0, 0, 2)
INSERT INTO tbl_RecordTypes (RecordType, RecordDescription, PrimaryDisplayName, PrimaryAddress, SecondaryDisplayName, SecondaryAddress,
  PriorityStart, Status, OpenConfirmationOnAutoLog, Signature, DDSubject, DDMessage, DDAlert, ANSubject, ANMessage, AENSubject, AENMessage,
  NewNotificationSubject, NewNotificationMessage, ClosedNotificationSubject, ClosedNotificationMessage, SignOffNotificationSubject,
  SignOffNotificationMessage, StartHour, StartMin, EndHour, EndMin, OnlyWeekdays, SiteExclusion)
VALUES (N'Hazard', N'Hazard reports', N'OHS Hazards', N'hazards@localhost', N'OHS Administrator', N'admin@localhost', 3, 1, 0, N'',
  N'Hazard due soon [Hazard #[HAZARDID]]', N'Hazard [HAZARDID] ([HAZARDDESCRIPTION]) is due on [HAZARDDUEDATE].', 1440,
  N'Action assigned', N'An action has been assigned to you for hazard [PARENTID]. Action number [RECORDACTIONID].',
  N'Action escalation [Hazard #[PARENTID]] [Action #[RECORDACTIONID]]', N'Action [RECORDACTIONID] on hazard [PARENTID] needs attention.',
  N'New hazard [Hazard #[HAZARDID]]', N'Hazard [HAZARDID] was logged: [HAZARDDESCRIPTION]',
  N'Hazard closed [Hazard #[HAZARDID]]', N'Hazard [HAZARDID] has been closed: [HAZARDDESCRIPTION]',
  N'Sign off required [Hazard #[HAZARDID]]', N'[HAZARDCONTACTFIRST] [HAZARDCONTACTLAST], please sign off hazard [HAZARDID]: [HAZARDDESCRIPTION]', 9, 0, 17, 0, 1, 0),
 (N'Incident', N'Incident reports', N'OHS Incidents', N'incidents@localhost', N'OHS Administrator', N'admin@localhost', 3, 1, 0, N'',
  N'Incident due soon [Incident #[INCIDENTID]]', N'Incident [INCIDENTID] ([INCIDENTDESCRIPTION]) is due on [INCIDENTDUEDATE].', 1440,
  N'Action assigned', N'An action has been assigned to you for incident [PARENTID]. Action number [RECORDACTIONID].',
  N'Action escalation [Incident #[PARENTID]] [Action #[RECORDACTIONID]]', N'Action [RECORDACTIONID] on incident [PARENTID] needs attention.',
  N'New incident [Incident #[INCIDENTID]]', N'Incident [INCIDENTID] was logged: [INCIDENTDESCRIPTION]',
  N'Incident closed [Incident #[INCIDENTID]]', N'Incident [INCIDENTID] has been closed: [INCIDENTDESCRIPTION]',
  N'Sign off required [Incident #[INCIDENTID]]', N'[INCIDENTCONTACTFIRST] [INCIDENTCONTACTLAST], please sign off incident [INCIDENTID]: [INCIDENTDESCRIPTION]', 9, 0, 17, 0, 1, 0)
INSERT INTO tbl_Status (StatusID, Status) VALUES (1, N'New'), (2, N'Open'), (3, N'Closed'), (4, N'In Progress'), (5, N'Pending Sign Off'),
  (6, N'Cancelled'), (7, N'Re-opened')
INSERT INTO tbl_Priority (PriorityID, PriorityDesc) VALUES (1, N'Urgent'), (2, N'High'), (3, N'Medium'), (4, N'Low')
INSERT INTO tbl_RecordTypeDueDates (RecordTypeID, PriorityID, DisplayLabel, NumMins, AbsoluteMins) VALUES
  (1, 1, N'Urgent (4 hours)', 240, 1), (1, 2, N'High (1 day)', 1440, 1), (1, 3, N'Medium (3 days)', 4320, 1), (1, 4, N'Low (7 days)', 10080, 1),
  (2, 1, N'Urgent (4 hours)', 240, 1), (2, 2, N'High (1 day)', 1440, 1), (2, 3, N'Medium (3 days)', 4320, 1), (2, 4, N'Low (7 days)', 10080, 1)
INSERT INTO tbl_VisualAlerts (RecordTypeID, Alert1, Alert1Colour, Alert2, Alert2Colour, Alert3, Alert3Colour, Alert4, Alert4Colour, Alert5,
  Alert5Colour) VALUES (1, 50, N'FFFF99', 75, N'FFCC66', 90, N'FF9999', 0, N'', 0, N''), (2, 50, N'FFFF99', 75, N'FFCC66', 90, N'FF9999', 0, N'', 0, N'')
INSERT INTO tbl_RecordUpdateTemplates (TemplateName, DateEntered, LastUpdated, UpdateTypeID, MailTo, MailCc, MailBcc, Subject, Body, SignatureID)
VALUES (N'Acknowledgement', GETDATE(), GETDATE(), 1, N'', N'', N'', N'We have received your report [HAZARDID]',
  N'<p>Thank you for your report. It has been logged and will be reviewed.</p>', 0)
INSERT INTO tbl_ReceivedBy (ReceivedByID, ReceivedBy) VALUES (1, N'Phone'), (2, N'Email'), (3, N'In Person'), (4, N'Report Form')
INSERT INTO tbl_HazardType (HazardTypeID, HazardType) VALUES (1, N'Physical'), (2, N'Chemical'), (3, N'Biological'), (4, N'Ergonomic'),
  (5, N'Psychosocial')
INSERT INTO tbl_Location (LocationID, Location) VALUES (1, N'Office'), (2, N'Workshop'), (3, N'Warehouse'), (4, N'Site')
INSERT INTO tbl_Consequence (ConsequenceID, ConsequenceDescriptor, ConsequenceLevel) VALUES (1, N'Insignificant', 1), (2, N'Minor', 2),
  (3, N'Moderate', 3), (4, N'Major', 4), (5, N'Catastrophic', 5)
INSERT INTO tbl_Likelihood (LikelihoodID, LikelihoodDescriptor, LikelihoodLevel) VALUES (1, N'Rare', 1), (2, N'Unlikely', 2),
  (3, N'Possible', 3), (4, N'Likely', 4), (5, N'Almost Certain', 5)
INSERT INTO tbl_LevelOfRisk (RiskID, ShortDescription, Description) VALUES (1, N'E', N'Extreme risk'), (2, N'H', N'High risk'),
  (3, N'M', N'Moderate risk'), (4, N'L', N'Low risk')
INSERT INTO tbl_RiskAnalysisMatrix (ConsequenceID, LikelihoodID, RiskID) VALUES
  (1, 1, 4), (1, 2, 4), (1, 3, 4), (1, 4, 3), (1, 5, 2), (2, 1, 4), (2, 2, 4), (2, 3, 3), (2, 4, 2), (2, 5, 2),
  (3, 1, 3), (3, 2, 3), (3, 3, 2), (3, 4, 2), (3, 5, 1), (4, 1, 2), (4, 2, 2), (4, 3, 1), (4, 4, 1), (4, 5, 1),
  (5, 1, 2), (5, 2, 1), (5, 3, 1), (5, 4, 1), (5, 5, 1)
-- Contact slots 1-10; columns A-E: hazards by RiskID 1-4 (A-D), incidents by ConsequenceID 5-1 (A-E)
INSERT INTO tbl_HazardContactSettings (ContactSlotID, SiteID, SystemLabel, RecNum, ASignOff, ANotification1, ANotification2, BSignOff,
  BNotification1, BNotification2, CSignOff, CNotification1, CNotification2, DSignOff, DNotification1, DNotification2, ESignOff,
  ENotification1, ENotification2, SysReplication) VALUES
  (1, 1, N'Reported By', 0, 0, 1, 1, 0, 1, 1, 0, 1, 1, 0, 1, 1, 0, 1, 1, 2), (2, 1, N'Supervisor', 0, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 2),
  (3, 1, N'Manager', 0, 1, 1, 1, 1, 1, 1, 0, 1, 1, 0, 0, 1, 0, 0, 1, 2), (4, 1, N'OHS Officer', 0, 1, 1, 1, 0, 1, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0, 2),
  (5, 1, N'Contact 5', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2), (6, 1, N'Contact 6', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2),
  (7, 1, N'Contact 7', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2), (8, 1, N'Contact 8', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2),
  (9, 1, N'Contact 9', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2), (10, 1, N'Contact 10', 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 2)
INSERT INTO tbl_IncidentContactSettings SELECT * FROM tbl_HazardContactSettings
INSERT INTO tbl_HazardInvestigationList1 (List1ID, List1Value) VALUES (1, N'Training'), (2, N'Procedure'), (3, N'Equipment')
INSERT INTO tbl_HazardInvestigationList2 (List2ID, List2Value) VALUES (1, N'Training'), (2, N'Procedure'), (3, N'Equipment')
INSERT INTO tbl_HazardInvestigationList3 (List3ID, List3Value) VALUES (1, N'Training'), (2, N'Procedure'), (3, N'Equipment')
INSERT INTO tbl_IncidentInvestigationList1 (List1ID, List1Value) VALUES (1, N'Training'), (2, N'Procedure'), (3, N'Equipment')
INSERT INTO tbl_IncidentInvestigationList2 (List2ID, List2Value) VALUES (1, N'Training'), (2, N'Procedure'), (3, N'Equipment')
INSERT INTO tbl_IncidentInvestigationList3 (List3ID, List3Value) VALUES (1, N'Training'), (2, N'Procedure'), (3, N'Equipment')
INSERT INTO tbl_MedicalAttention (MedicalAttentionID, MedicalAttention) VALUES (1, N'None'), (2, N'First Aid'), (3, N'Doctor'), (4, N'Hospital')
INSERT INTO tbl_NatureOfInjuryDisease (NatureOfInjuryDiseaseID, NatureOfInjuryDisease) VALUES (1, N'Sprain or Strain'), (2, N'Cut or Laceration'),
  (3, N'Fracture'), (4, N'Burn'), (5, N'Other')
INSERT INTO tbl_BodilyLocation (BodilyLocationID, BodilyLocation) VALUES (1, N'Head'), (2, N'Back'), (3, N'Arm or Hand'), (4, N'Leg or Foot'),
  (5, N'Other')
INSERT INTO tbl_AgencyOfInjuryDisease (AgencyOfInjuryDiseaseID, AgencyOfInjuryDisease) VALUES (1, N'Machinery'), (2, N'Vehicle'),
  (3, N'Chemical'), (4, N'Other')
INSERT INTO tbl_MechanismOfInjuryDisease (MechanismOfInjuryDiseaseID, MechanismOfInjuryDisease) VALUES (1, N'Fall'), (2, N'Hit by Object'),
  (3, N'Manual Handling'), (4, N'Other')
INSERT INTO tbl_ActionTypes (ActionTypeID, ActionType) VALUES (1, N'Corrective'), (2, N'Preventive'), (3, N'Investigation')
-- 1 = completed (RecordActionDetails stamps DateCompleted); 2-6 are open (escalations)
INSERT INTO tbl_ActionStatus (ActionStatusID, ActionStatus) VALUES (1, N'Completed'), (2, N'Not Started'), (3, N'In Progress'),
  (4, N'Waiting'), (5, N'On Hold'), (6, N'Re-opened')
INSERT INTO tbl_ActionRisk (RiskID, Risk) VALUES (1, N'High'), (2, N'Medium'), (3, N'Low')
INSERT INTO tbl_ActionCustom1 (ActionCustom1ID, ActionCustom1) VALUES (1, N'Option A'), (2, N'Option B')
INSERT INTO tbl_ActionCustom2 (ActionCustom2ID, ActionCustom2) VALUES (1, N'Option A'), (2, N'Option B')
INSERT INTO tbl_ActionCustom3 (ActionCustom3ID, ActionCustom3) VALUES (1, N'Option A'), (2, N'Option B')
INSERT INTO tbl_AssetTypes (AssetTypeID, AssetType) VALUES (1, N'Computer'), (2, N'Vehicle'), (3, N'Plant'), (4, N'Safety Equipment')
INSERT INTO tbl_AssetStatus (AssetStatusID, AssetStatus) VALUES (1, N'In Use'), (2, N'In Store'), (3, N'Under Repair'), (4, N'Disposed')
INSERT INTO tbl_AssetManufacturer (AssetManufacturerID, AssetManufacturer) VALUES (1, N'Generic'), (2, N'Other')
INSERT INTO tbl_AssetWarrantyTypes (WarrantyTypeID, WarrantyType) VALUES (1, N'Manufacturer'), (2, N'Extended'), (3, N'None')
INSERT INTO tbl_EventCategories (CategoryID, CategoryTitle, CategoryDesc) VALUES (1, N'Training', N'Training sessions'),
  (2, N'Inspection', N'Workplace inspections'), (3, N'Meeting', N'Safety committee meetings')
INSERT INTO tbl_HotNewsCategories (CategoryID, CategoryTitle) VALUES (1, N'General'), (2, N'Safety Alert')
INSERT INTO tbl_kbcategory (KBID, CategoryID, CategoryTitle, CategoryDesc) VALUES (1, 1, N'General', N'General articles'),
  (1, 2, N'Procedures', N'Safe work procedures'), (1, 3, N'Equipment', N'Plant and equipment')
INSERT INTO tbl_kbsections (KBID, SectionID, Section1, Section2, Section3, Section4, Section5, Section6, Section7)
VALUES (1, 1, N'Summary', N'Hazards', N'Controls', N'Procedure', N'Resolution', N'References', N'Notes')
INSERT INTO tbl_SystemLabels (SystemLabel, CustomLabel) VALUES (N'SysLabel2', N'Record'), (N'SysLabel15', N'Division'),
  (N'SysLabel16', N'Department'), (N'SysLabel17', N'Location'), (N'SysLabel18', N'Computer'), (N'SysLabel19', N'Username'),
  (N'SysLabel24', N'Custom 1'), (N'SysLabel25', N'Custom 2'), (N'SysLabel26', N'Custom 3'), (N'SysLabel27', N'Check 1'),
  (N'SysLabel28', N'Division'), (N'SysLabel29', N'Department'), (N'SysLabel30', N'Location')
INSERT INTO tbl_FileTypes (FileExtension, MimeType) VALUES (N'TXT', N'text/plain'), (N'HTM', N'text/html'), (N'PDF', N'application/pdf'),
  (N'JPG', N'image/jpeg'), (N'GIF', N'image/gif'), (N'PNG', N'image/png'), (N'DOC', N'application/msword'),
  (N'XLS', N'application/vnd.ms-excel'), (N'ZIP', N'application/zip'), (N'EML', N'message/rfc822')
-- Audit entry names (action_log and audit_details join them)
INSERT INTO tbl_RecordActions (ActionID, ActionName) VALUES (50, N'Action Title Changed'), (51, N'Action Details Changed'),
  (52, N'Action Notes Changed'), (53, N'Action Resolution Changed'), (54, N'Action Type Changed'), (55, N'Action Status Changed'),
  (56, N'Action Percent Complete Changed'), (57, N'Action Risk Changed'), (58, N'Action Due Date Changed'),
  (59, N'Action Date Completed Changed'), (60, N'Action Custom 1 Changed'), (61, N'Action Custom 2 Changed'),
  (62, N'Action Custom 3 Changed'), (63, N'Action Assigned To Changed'), (64, N'Action Trigger 1 Changed'), (65, N'Action Trigger 2 Changed'),
  (66, N'Action Trigger 3 Changed'), (67, N'Action Trigger 4 Changed'), (68, N'Action Trigger 5 Changed'),
  (69, N'Action Recipients 1 Changed'), (70, N'Action Recipients 2 Changed'), (71, N'Action Recipients 3 Changed'),
  (72, N'Action Recipients 4 Changed'), (73, N'Action Recipients 5 Changed'), (74, N'Action Notification'), (75, N'Action Escalation'),
  (76, N'Action Email Update'), (77, N'Action Check 1 Changed'), (78, N'Hazard Logged'), (79, N'Hazard Description Changed'),
  (80, N'Hazard Details Changed'), (81, N'Hazard Suggestion Changed'), (82, N'Hazard Notes Changed'),
  (83, N'Hazard Reference Number Changed'), (84, N'Hazard Date Changed'), (85, N'Hazard Reported By Changed'),
  (86, N'Hazard Received By Changed'), (87, N'Hazard Location Changed'), (88, N'Hazard Status Changed'),
  (89, N'Hazard Consequence Changed'), (90, N'Hazard Likelihood Changed'), (91, N'Hazard Controls Required Changed'),
  (92, N'Hazard Elimination Changed'), (93, N'Hazard Substitution Changed'), (94, N'Hazard Engineering Changed'),
  (95, N'Hazard Administrative Changed'), (96, N'Hazard PPE Changed'), (97, N'Hazard Investigation Question 1 Changed'),
  (98, N'Hazard Investigation Question 2 Changed'), (99, N'Hazard Investigation Question 3 Changed'),
  (100, N'Hazard Investigation Question 4 Changed'), (101, N'Hazard Investigation Question 5 Changed'), (112, N'Hazard Comment'),
  (113, N'Hazard Log'), (114, N'Hazard Email Update'), (115, N'Hazard New Notification'), (116, N'Hazard Closed Notification'),
  (117, N'Hazard Sign Off Notification'), (118, N'Hazard Type Changed'), (119, N'Hazard Sign Off Removed'),
  (120, N'Hazard Reported Date Changed'), (121, N'Hazard Priority Changed'), (122, N'Hazard Due Date Changed'),
  (123, N'Hazard Owner Changed'), (124, N'Hazard Due Date Notification'), (200, N'Incident Logged'),
  (201, N'Incident Description Changed'), (202, N'Incident Details Changed'), (203, N'Incident Location Changed'),
  (204, N'Incident Witness Changed'), (205, N'Incident Reference Number Changed'), (206, N'Incident Date Changed'),
  (207, N'Incident Reported By Changed'), (208, N'Incident Received By Changed'), (214, N'Incident Notifiable Changed'),
  (215, N'Incident Consequence Changed'), (216, N'Incident Status Changed'), (217, N'Incident Priority Changed'),
  (218, N'Incident Due Date Changed'), (219, N'Incident Owner Changed'), (220, N'Incident Investigation Question 1 Changed'),
  (221, N'Incident Investigation Question 2 Changed'), (222, N'Incident Investigation Question 3 Changed'),
  (223, N'Incident Investigation Question 4 Changed'), (224, N'Incident Investigation Question 5 Changed'),
  (225, N'Incident Investigation Question 6 Changed'), (226, N'Incident Investigation Question 7 Changed'), (237, N'Incident Comment'),
  (238, N'Incident Log'), (239, N'Incident Email Update'), (240, N'Incident New Notification'), (241, N'Incident Closed Notification'),
  (242, N'Incident Sign Off Notification'), (243, N'Incident Investigation Date Changed'), (244, N'Incident Primary Investigator Changed'),
  (245, N'Incident Secondary Investigators Changed'), (246, N'Incident Due Date Notification'), (247, N'Incident Sign Off Removed'),
  (248, N'Incident Reported Date Changed'), (300, N'Email Received')
GO
