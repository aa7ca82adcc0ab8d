-- The failure messages that ProcessError answers with, one row per locale.
CREATE TABLE GTKT_FailureMessage (
    Locale NVARCHAR(10) NOT NULL PRIMARY KEY,
    ActionToTake NVARCHAR(200) NOT NULL,
    SummaryInfo NVARCHAR(500) NOT NULL,
    DetailedInfo NVARCHAR(2000) NOT NULL
);
GO
CREATE PROCEDURE GTKT_SP_GetFailureMessage @nvLocale NVARCHAR(10)
AS
    SELECT ActionToTake, SummaryInfo, DetailedInfo FROM GTKT_FailureMessage WHERE Locale = @nvLocale;
GO
