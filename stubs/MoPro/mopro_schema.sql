-- Stand-in for the MoPro ("Momentum Pro") ERP database that 004_ValtatiaIPManager reads over ODBC.
-- PostgreSQL with a PUB schema, reached through unixodbc + odbc-postgresql (DSN "MoPro").
-- Holds only the tables and columns 004's queries name (clsDbMoProItems, clsDbMoProSchedule,
-- clsDbMoProInvoices). Names are unquoted, so PostgreSQL folds them to lower case as the queries do.

DROP SCHEMA IF EXISTS PUB CASCADE;
CREATE SCHEMA PUB;

CREATE TABLE PUB.product (
    SKU integer PRIMARY KEY,
    prod_code varchar(30) NOT NULL,
    prod_group varchar(30),
    Description varchar(100),
    Base_Price numeric(18, 4),
    Active integer NOT NULL DEFAULT 1
);

CREATE TABLE PUB.Schedule (
    sched_code varchar(30) PRIMARY KEY,
    Description varchar(100),
    Start_Date date,
    Finalised integer NOT NULL DEFAULT 0
);

CREATE TABLE PUB.schedprod (
    sched_code varchar(30) NOT NULL REFERENCES PUB.Schedule (sched_code),
    SKU integer NOT NULL REFERENCES PUB.product (SKU),
    Price numeric(18, 4),
    PRIMARY KEY (sched_code, SKU)
);

CREATE TABLE PUB.debinv (
    Invoice integer PRIMARY KEY,
    category1 varchar(30),
    category2 varchar(30),
    category4 varchar(30),
    ent_code_sale varchar(20),
    tran_Date date,
    cust_po varchar(30),
    Finalised integer NOT NULL DEFAULT 0
);

CREATE TABLE PUB.debinvline (
    Invoice integer NOT NULL REFERENCES PUB.debinv (Invoice),
    line_no integer NOT NULL,
    SKU integer NOT NULL REFERENCES PUB.product (SKU),
    comment varchar(100),
    description varchar(100),
    qty_supplied numeric(18, 4),
    ext_total numeric(18, 4),
    PRIMARY KEY (Invoice, line_no)
);

-- MoPro's SQL joins text with "+" (clsDbMoProInvoices: category2 + category4).
DROP OPERATOR IF EXISTS public.+ (text, text);
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
