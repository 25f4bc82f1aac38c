-- Trouble Ticket System: schema and minimal seed (plain PostgreSQL).
-- Load into an empty database:  psql -d <database> -f TroubleTicketSystem.sql
-- The trouble-ticket tables (config ConnectionString) and the merchandise-management tables
-- (config WiWaConnectionString) may live in the same database. Names are case-exact: always quote.

CREATE SCHEMA dbo;

-- Trouble-ticket tables. The key is always the first column.
CREATE TABLE dbo."State" (
    "StateID" serial PRIMARY KEY,
    "StateGroup" text NOT NULL,
    "StateText" text NOT NULL,
    "GroupOrder" integer NOT NULL
);

CREATE TABLE dbo."Ticket" (
    "TicketID" serial PRIMARY KEY,
    "CustomerID" integer,
    "CustomerOfCompany" integer,
    "Description" text,
    "Details" text NOT NULL DEFAULT '',
    "DueTo" timestamp NOT NULL DEFAULT (now() + interval '1 hour'),
    "StateID" integer,
    "Invoiced" boolean NOT NULL DEFAULT false,
    "Billable" boolean NOT NULL DEFAULT true
);

CREATE TABLE dbo."Activity" (
    "ActivityID" serial PRIMARY KEY,
    "TicketID" integer,
    "CustomerID" integer,
    "StateID" integer,
    "BillingArticleID" integer,
    "Billable" boolean,
    "Invoiced" boolean NOT NULL DEFAULT false,
    "Description" text,
    "Text" text,
    "StartTime" timestamp,
    "EndTime" timestamp,
    "NetTime" interval,
    "RepairOrderID" integer,
    "CheckID" integer
);

CREATE TABLE dbo."ActivityArticle" (
    "ActivityArticleID" serial PRIMARY KEY,
    "ActivityID" integer,
    "ArticleNo" text,
    "Quantity" numeric,
    "AdditionalInfo" text
);

-- Column order matters (frmOptionen adds rows positionally).
CREATE TABLE dbo."BillingArticle" (
    "BillingArticleID" serial PRIMARY KEY,
    "UsersID" integer,
    "ArticleID" text,
    "Description" text
);

CREATE TABLE dbo."Dictionary" (
    "DictionaryID" serial PRIMARY KEY,
    "DictionaryName" text,
    "Description" text,
    "Value" text
);

-- Framework tables (users, access rights, appointments).
CREATE TABLE dbo."Users" (
    "UsersID" serial PRIMARY KEY,
    "FullName" text,
    "AbbreviatedName" text,
    "Login" text
);

CREATE TABLE dbo."Assignment" (
    "AssignmentID" serial PRIMARY KEY,
    "UsersID" integer,
    "TableName" text,
    "ObjectID" integer,
    "RootNameSpace" text,
    "AccessLevel" integer
);

CREATE TABLE dbo."Appointment" (
    "AppointmentID" serial PRIMARY KEY,
    "Subject" text,
    "Details" text,
    "StartTime" timestamp,
    "EndTime" timestamp,
    "ReferencedTable" text,
    "ReferencedID" text
);

CREATE TABLE dbo."AppointmentRelation" (
    "AppointmentRelationID" serial PRIMARY KEY,
    "AppointmentID" integer,
    "UsersID" integer
);

-- Merchandise-management tables (read by the program). Column [1] of the employee tables is
-- "ReferencedID", the customer or vendor they belong to.
CREATE TABLE dbo."Customer" (
    "CustomerID" integer PRIMARY KEY,
    "Name1" text,
    "Name2" text,
    "Phone" text,
    "Street" text,
    "Zip" text,
    "City" text
);

CREATE TABLE dbo."Customer_Employee" (
    "Customer_EmployeeID" serial PRIMARY KEY,
    "ReferencedID" integer,
    "Title" text,
    "Name" text,
    "SurName" text,
    "Phone" text,
    "Phone2" text,
    "Mobile" text
);

CREATE TABLE dbo."Vendor" (
    "VendorID" integer PRIMARY KEY,
    "Name1" text,
    "Name2" text,
    "Phone" text,
    "Street" text,
    "Zip" text,
    "City" text
);

CREATE TABLE dbo."Vendor_Employee" (
    "Vendor_EmployeeID" serial PRIMARY KEY,
    "ReferencedID" integer,
    "Title" text,
    "Name" text,
    "SurName" text,
    "Phone" text
);

CREATE TABLE dbo."Article" (
    "ArticleID" integer PRIMARY KEY,
    "ArticleNo" text,
    "Description" text,
    "Description2" text
);

-- Seed: the states (GroupOrder 0 is the initial state, the highest the closed/done one) and
-- the own company.
INSERT INTO dbo."State" ("StateGroup", "StateText", "GroupOrder") VALUES
    ('Ticket', 'Offen', 0),
    ('Ticket', 'In Bearbeitung', 1),
    ('Ticket', 'Geschlossen', 2),
    ('Activity', 'Offen', 0),
    ('Activity', 'In Bearbeitung', 1),
    ('Activity', 'Erledigt', 2);

INSERT INTO dbo."Customer" ("CustomerID", "Name1") VALUES (50000, 'Eigene Firma');
