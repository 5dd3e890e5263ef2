-- Tables that CRMModule and CPreferences.PropertyInfo read and write.
CREATE TABLE MemberGroup (
  MemberGroupID INT NOT NULL PRIMARY KEY,
  MemberGroupName VARCHAR(100),
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE Provinces (
  ProvinceID INT NOT NULL PRIMARY KEY,
  ProvinceName VARCHAR(100),
  LangID INT
);

CREATE TABLE Members (
  MemberID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  MemberCode VARCHAR(50),
  MemberFirstName VARCHAR(100),
  MemberLastName VARCHAR(100),
  MemberEmail VARCHAR(200),
  MemberTelephone VARCHAR(50),
  MemberMobile VARCHAR(50),
  MemberAddress1 VARCHAR(200),
  MemberAddress2 VARCHAR(200),
  MemberCity VARCHAR(100),
  MemberZipCode VARCHAR(20),
  MemberProvince INT,
  MemberGender INT NOT NULL DEFAULT 0,
  MemberGroupID INT,
  MemberBirthDay DATE,
  MemberExpiration DATE,
  MemberAdditional TEXT,
  InputDate DATETIME,
  UpdateDate DATETIME,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE UserDefineData (
  UDDID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UDDName VARCHAR(100),
  UDDTypeID INT NOT NULL,
  UDDPropID INT NOT NULL,
  MemberOrStaff INT NOT NULL DEFAULT 1,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE UserDefineOption (
  OptionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UDDID INT NOT NULL,
  OptionName VARCHAR(100)
);

CREATE TABLE UserDefineValue (
  UDDID INT NOT NULL,
  MemberStaffID INT NOT NULL,
  MemberOrStaff INT NOT NULL DEFAULT 1,
  HistoryGroupID INT NOT NULL DEFAULT 0,
  OptionID INT,
  UDVText VARCHAR(255),
  UDVValue DOUBLE,
  UDVDate DATE
);

CREATE TABLE MemberSearchColumn (
  StaffID INT NOT NULL,
  DataType INT NOT NULL,
  UDDID INT NOT NULL,
  Ordering INT NOT NULL
);

CREATE TABLE VoucherDetail (
  VoucherTypeID INT NOT NULL PRIMARY KEY,
  VoucherTypeName VARCHAR(100),
  TypeID INT NOT NULL,
  Activated INT NOT NULL DEFAULT 1,
  SoldVoucher INT NOT NULL DEFAULT 0,
  ExpireDate DATE,
  Deleted INT NOT NULL DEFAULT 0
);

CREATE TABLE Vouchers (
  VoucherID INT NOT NULL PRIMARY KEY,
  VoucherTypeID INT NOT NULL,
  Used INT NOT NULL DEFAULT 0
);

CREATE TABLE VoucherRange (
  VoucherTypeID INT NOT NULL,
  StartNumber INT NOT NULL,
  EndNumber INT NOT NULL
);

CREATE TABLE Property (
  PropertyID INT NOT NULL PRIMARY KEY,
  HeadOrBranch INT NOT NULL DEFAULT 0
);

-- The settings row that SearchMember reads (HeadOrBranch 1: head office, 0: branch).
INSERT INTO Property (PropertyID, HeadOrBranch) VALUES (1, 0);
