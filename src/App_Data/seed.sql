-- Seed rows: settings, categories, one template folio, the default folio, logins and contacts.
-- Run with psql -v rundir=/abs/path/src/App_Data/run. The code appends "\name" to both folders;
-- the trailing / keeps that inside files/ and temp/ even where \ is not turned into /.

INSERT INTO tblSecLogins (LoginID, LoginName, DispName, Email) VALUES
  (1, 'admin', 'Administrator', 'admin@example.com'),
  (2, 'alice', 'Alice', 'alice@example.com'),
  (3, 'bob', 'Bob', 'bob@example.com');
INSERT INTO tblCtcRoles (RoleID, PersonID, Organisation) VALUES (1, 1, ''), (2, 2, ''), (3, 3, '');
INSERT INTO tblCtcRoleTags (RoleID, TagName) VALUES (1, 'Managers'), (1, 'Staff'), (2, 'Staff'), (3, 'Staff');

-- Category 2 holds templates (hidden, Flag 2), 3 is Uncategorised.
INSERT INTO tblKBCategories (CategoryID, Name, Target, OrderNo, ParentCategoryID, CategoryDepth, Flag) VALUES
  (1, 'General', '{Everyone}', 1, 0, 0, 0),
  (2, 'Templates', '{Everyone}', 9, 0, 0, 2),
  (3, 'Uncategorised', '{Everyone}', 8, 0, 0, 0),
  (4, 'How-To', '{Everyone}', 1, 1, 1, 0),
  (5, 'Reference', '{Everyone}', 2, 1, 1, 0),
  (6, 'Policies', '{Everyone}', 2, 0, 0, 0),
  (7, 'HR', '{Everyone}', 1, 6, 1, 0);

INSERT INTO tblKBLookup (LookupCat, LookupKey, Description, DispOrder, SortOrder) VALUES
  ('NuggetCatSetting', 'Uncategorised', '3', 0, 0),
  ('NuggetCatSetting', 'TemplateNugget', '2', 0, 0),
  ('NuggetSecSetting', 'Admin', '{admin}', 0, 0),
  ('Directories', 'KB_FileRootDir', :'rundir' || '/files/', 0, 0),
  ('Directories', 'KB_FileTempDir', :'rundir' || '/temp/', 0, 0),
  ('MainSetting', 'DMMode', '2', 0, 0),   -- document management plus: drafts show their Approval and Subscription phases
  ('AppSettings', 'DebugLvl', '0', 0, 0),
  ('ThumbnailSettings', 'ThumbnailsOnUpload', '1', 0, 0),
  ('ThumbnailSettings', 'ThumbnailsWidth', '120', 0, 0),
  ('ThumbnailSettings', 'ThumbnailsHeight', '90', 0, 0),
  ('SearchResults', 'MaxThumbnailImgSize', '50000', 0, 0),
  ('SearchResults', 'MaxThumbnailCount', '5', 0, 0),
  ('NuggetSearch2', 'Title', 'vwKBNuggetsV|Title', 40, 0),
  ('NuggetSearch2', 'Keywords', 'vwKBNuggetsV|Keywords', 25, 0),
  ('NuggetSearch2', 'Summary', 'vwKBNuggetsV|Summary', 20, 0),
  ('NuggetSearch2', 'FieldData', 'tblKBNuggetData|FieldData', 15, 0),
  ('KBConfig', 'RedirectCategory1', 'Policies', 0, 0),
  ('KBConfig', 'IndexPagePath', '/iKB/Search/QuickResult.aspx?ipp=0', 0, 0),
  ('FieldDataType', '1', 'Date', 0, 1),
  ('FieldDataType', '2', 'Numeric', 0, 2),
  ('FieldDataType', '3', 'Currency', 0, 3),
  ('FieldDataType', '4', 'Text', 0, 4),
  ('FieldDataType', '5', 'List', 0, 5),
  ('FieldDataValueList', 'Priority', 'Low|Medium|High', 0, 0),
  ('KeywordParseSQL', 'KeywordParseSQL', '', 0, 0),
  ('NuggetTemplate', 'QuickAdd', '1', 0, 0),
  ('DefaultNugget', 'DefaultNugget', '2', 0, 0),
  ('FileQuickAddFlds', 'QuickAdd', 'Title|Summary', 0, 0);

INSERT INTO tblKBFieldNames (FieldName, FieldType) VALUES ('Author', 4), ('Review Date', 1), ('Priority', 5);

-- Template folio 1: live, in Templates (Flag 1: not copied to folios made from it).
-- c{Creator} becomes c{<user>} in each new folio; Edit lets everyone start one.
INSERT INTO tblKBNuggets (InfoID, Title, Keywords, Summary, LatestVer, ReqdApprovalCnt, TemplateID, PostedOn)
  VALUES (1, 'Standard Folio', 'template', 'Blank folio template', 'v1.00.00', 0, 'QuickAdd', now());
INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy, PostedBy, PostedOn)
  VALUES (1, 'v1.00.00', 'Live', 1, 1, now());
INSERT INTO tblKBNuggetCategory (InfoID, CategoryID, Flag) VALUES (1, 2, 1);
INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) VALUES
  (1, 1, 'c{Creator}'), (1, 2, 'c{Creator};{Everyone}'), (1, 3, 'c{Creator}'),
  (1, 4, 'c{Creator}'), (1, 5, '{Everyone}');

-- Default folio 2 (KBAPI.DefaultInfoID): live, in no category, read by everyone; it holds the NoPreview image below.
INSERT INTO tblKBNuggets (InfoID, Title, LatestVer, ReqdApprovalCnt, PostedOn) VALUES (2, 'Default', 'v1.00.00', 0, now());
INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy, PostedBy, PostedOn)
  VALUES (2, 'v1.00.00', 'Live', 1, 1, now());
INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) VALUES
  (2, 1, '{admin}'), (2, 2, '{admin}'), (2, 3, '{admin}'), (2, 4, '{admin}'), (2, 5, '{Everyone}');

-- Explicit ids above do not move the identity sequences.
SELECT setval(pg_get_serial_sequence('tblSecLogins', 'loginid'), 3),
       setval(pg_get_serial_sequence('tblCtcRoles', 'roleid'), 3),
       setval(pg_get_serial_sequence('tblKBCategories', 'categoryid'), 7),
       setval(pg_get_serial_sequence('tblKBNuggets', 'infoid'), 2);

-- Files kept beside this script (a fresh start empties files/): the default folio's NoPreview image
-- (and its thumbnail NoPreviewt.png), shown for a template without a TemplatePreview, and one layout template.
INSERT INTO tblKBUploadFiles (FileName, FilePath, UploadedBy) VALUES
  ('NoPreview.png', :'rundir' || '/../NoPreview.png', 1),
  ('Plain.htm', :'rundir' || '/../Plain.htm', 1);
INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID, PageOrder, FileType)
  SELECT 2, 'v1.00.00', FileID, 255, 2 FROM tblKBUploadFiles WHERE FileName = 'NoPreview.png';
INSERT INTO tblKBViewTemplates (ViewTemplateID, FileID) SELECT 'Plain', FileID FROM tblKBUploadFiles WHERE FileName = 'Plain.htm';
