-- Database of the RADIUS server (003 BusLayer DataAccess) and of the admin site (006 RalveRen).
-- Run it once in an empty database (catalog RadiusServer; GO separates the batches, as in sqlcmd):
-- the tables, the stored procedures that DataAccess calls, and the first operator account of
-- the admin site.
-- Times of day (Services.StartTime/EndTime) are 'HH:mm:ss'; fees are per minute.

CREATE TABLE Companies (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50) NOT NULL)

CREATE TABLE Operators (
    ID int IDENTITY(1,1) PRIMARY KEY,
    UserID nvarchar(50) NOT NULL UNIQUE,
    Password nvarchar(50) NOT NULL,
    Name nvarchar(50) NOT NULL,
    CompanyID int NOT NULL DEFAULT 0,
    Administrator bit NOT NULL DEFAULT 0,
    Disable bit NOT NULL DEFAULT 0)

CREATE TABLE Services (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CompanyID int NOT NULL DEFAULT 0,
    Name nvarchar(50) NOT NULL,
    SignupFee decimal(18,4) NOT NULL DEFAULT 0,
    MonthlyFee decimal(18,4) NOT NULL DEFAULT 0,
    Duration int NOT NULL DEFAULT 0,
    DurationType char(1) NOT NULL DEFAULT 'D',
    Activate_On_First_Login bit NOT NULL DEFAULT 0,
    BillingDay smallint NOT NULL DEFAULT 0,
    MaxConn int NOT NULL DEFAULT 1,
    MaxLogin int NOT NULL DEFAULT 1,
    Disable bit NOT NULL DEFAULT 0,
    BillingModel smallint NOT NULL DEFAULT 0,
    EAPType smallint NOT NULL DEFAULT 0,
    StartTime nvarchar(8) NOT NULL DEFAULT '00:00:00',
    EndTime nvarchar(8) NOT NULL DEFAULT '23:59:59',
    MinuteFee decimal(18,4) NOT NULL DEFAULT 0,
    MinTime int NOT NULL DEFAULT 0,
    KByteFee decimal(18,4) NOT NULL DEFAULT 0,
    MinuteFee2 decimal(18,4) NOT NULL DEFAULT 0,
    MinTime2 int NOT NULL DEFAULT 0,
    EnableSurcharges bit NOT NULL DEFAULT 0,
    FirstCallFee decimal(18,4) NOT NULL DEFAULT 0,
    ConnectionFee decimal(18,4) NOT NULL DEFAULT 0,
    MaintenanceFee decimal(18,4) NOT NULL DEFAULT 0,
    MaintenanceDays int NOT NULL DEFAULT 0,
    IsVoIP bit NOT NULL DEFAULT 0)

CREATE TABLE Customers (
    ID int IDENTITY(1,1) PRIMARY KEY,
    FName nvarchar(50), MName nvarchar(50), LName nvarchar(50),
    Address1 nvarchar(100), Address2 nvarchar(100), City nvarchar(50), State nvarchar(50),
    ZIP nvarchar(20), Phone nvarchar(30), Fax nvarchar(30), Email nvarchar(100),
    IdentificationNumber nvarchar(50),
    MaxConn int NOT NULL DEFAULT 1,
    Disable bit NOT NULL DEFAULT 0,
    Deleted bit NOT NULL DEFAULT 0,
    StartDate datetime,
    EndDate datetime NOT NULL,
    CompanyID int NOT NULL DEFAULT 0,
    ServiceID int NOT NULL DEFAULT 0,
    Balance decimal(18,4) NOT NULL DEFAULT 0,
    Email_Sent bit NOT NULL DEFAULT 0,
    Use_IP_Pool bit NOT NULL DEFAULT 0,
    IP varchar(20),
    LastBillingDate datetime,
    LastMaintenanceDate datetime)

CREATE TABLE Logins (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CustomerID int NOT NULL,
    LoginID nvarchar(100) NOT NULL UNIQUE,
    Password nvarchar(50) NOT NULL)

CREATE TABLE Connected (
    LoginID nvarchar(100) NOT NULL,
    NasIP varchar(20),
    NasPort varchar(10),
    IP varchar(20),
    AcctSessionID varchar(256),
    CalledStationID varchar(256),
    StartTime datetime,
    LastUpdated datetime NOT NULL,
    Minutes int NOT NULL DEFAULT 0,
    Upload decimal(20,0) NOT NULL DEFAULT 0,
    Download decimal(20,0) NOT NULL DEFAULT 0)

CREATE TABLE Usage (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CustomerID int NOT NULL,
    ServiceID int NOT NULL,
    LoginID nvarchar(100) NOT NULL,
    StartTime datetime NOT NULL,
    StopTime datetime NOT NULL,
    Seconds int NOT NULL,
    Seconds1 int NOT NULL,
    Seconds2 int NOT NULL,
    Download decimal(20,0) NOT NULL,
    Upload decimal(20,0) NOT NULL,
    Bandwidth int NOT NULL,
    Cause int NOT NULL,
    DialedNumber varchar(50),
    CallingStationID varchar(50),
    FramedIPAddress varchar(20),
    AcctSessionId varchar(256),
    VoIP bit NOT NULL DEFAULT 0)

CREATE TABLE Payments (
    ID int IDENTITY(1,1) PRIMARY KEY,
    CustomerID int NOT NULL,
    Amount decimal(18,4) NOT NULL,
    PaymentDate datetime NOT NULL)

CREATE TABLE CustomAttribs (
    ID int IDENTITY(1,1) PRIMARY KEY,
    ServiceID int,
    CustomerID int,
    PeriodID int,
    AttribName varchar(50) NOT NULL,
    AttribValue varchar(250) NOT NULL,
    EvaluateAttribName varchar(50) NOT NULL DEFAULT '',
    EvaluateType int NOT NULL DEFAULT 0,
    EvaluateValue varchar(250) NOT NULL DEFAULT '')

CREATE TABLE Surcharges (
    ID int IDENTITY(1,1) PRIMARY KEY,
    ServiceID int NOT NULL,
    Surcharge decimal(18,4) NOT NULL,
    SurchargeType int NOT NULL DEFAULT 0,
    EvaluateAttribName varchar(50) NOT NULL DEFAULT '',
    EvaluateType int NOT NULL DEFAULT 0,
    EvaluateValue varchar(250) NOT NULL DEFAULT '',
    OrderId int NOT NULL DEFAULT 0)

CREATE TABLE VoIPPrices (
    ID int IDENTITY(1,1) PRIMARY KEY,
    ServiceID int NOT NULL,
    CountryCode varchar(20) NOT NULL,
    Price decimal(18,4) NOT NULL)

CREATE TABLE Clients (
    IP varchar(20) NOT NULL PRIMARY KEY,
    Secret varchar(50) NOT NULL,
    IncomingPort int NOT NULL DEFAULT 0)

-- One column per attribute name listed in the service's Logs\RADIUS.Log.
CREATE TABLE PacketLog (
    [Date] datetime NOT NULL,
    PacketType varchar(50) NOT NULL,
    TargetIP varchar(20),
    [User-Name] varchar(250),
    [NAS-IP-Address] varchar(250),
    [NAS-Port] varchar(250),
    [Framed-IP-Address] varchar(250),
    [Called-Station-Id] varchar(250),
    [Calling-Station-Id] varchar(250),
    [Acct-Status-Type] varchar(250),
    [Acct-Session-Id] varchar(250),
    [Acct-Session-Time] varchar(250),
    [Reply-Message] varchar(250))

CREATE TABLE ErrorLog (
    ID int IDENTITY(1,1) PRIMARY KEY,
    [Date] datetime NOT NULL,
    Message varchar(200) NOT NULL,
    Client varchar(30),
    ErrorID int NOT NULL)

-- The first operator of the admin site.
INSERT INTO Operators (UserID, Password, Name, CompanyID, Administrator, Disable)
VALUES (N'admin', N'admin', N'Administrator', 0, 1, 0)
GO

-- A login with its customer and service. Connections counts the customer's open sessions;
-- a VoIP service prices the call by the longest country code that begins @DialedNumber.
CREATE PROCEDURE GetLoginInfo
    @LoginID nvarchar(100),
    @DialedNumber varchar(20)
AS
BEGIN
    DECLARE @Price decimal(18,4)
    SELECT @Price = V.Price
    FROM Logins L JOIN Customers C ON C.ID = L.CustomerID
        JOIN Services S ON S.ID = C.ServiceID AND S.IsVoIP = 1
        JOIN VoIPPrices V ON V.ServiceID = S.ID
    WHERE L.LoginID = @LoginID AND V.CountryCode = SUBSTRING(@DialedNumber, 1, LEN(V.CountryCode))
    ORDER BY LEN(V.CountryCode)

    SELECT L.CustomerID, L.Password, C.Disable, C.MaxConn, C.EndDate,
        (SELECT COUNT(*) FROM Connected N JOIN Logins L2 ON L2.LoginID = N.LoginID
         WHERE L2.CustomerID = C.ID) AS Connections,
        C.Balance, ISNULL(S.ID, 0) AS ServiceID, S.EAPType, S.BillingModel, S.StartTime, S.EndTime,
        ISNULL(@Price, S.MinuteFee) AS MinuteFee, S.MinTime, S.MinTime2, S.KByteFee,
        ISNULL(@Price, S.MinuteFee2) AS MinuteFee2, S.Disable AS ServiceDisable,
        ISNULL(C.IP, '') AS IP, S.EnableSurcharges, S.IsVoIP
    FROM Logins L JOIN Customers C ON C.ID = L.CustomerID
        LEFT JOIN Services S ON S.ID = C.ServiceID
    WHERE L.LoginID = @LoginID AND C.Deleted = 0
END
GO

-- Accounting-Start: the session becomes an open connection.
CREATE PROCEDURE SetConnectedInfo
    @LoginID nvarchar(100),
    @NasIP varchar(20),
    @NasPort varchar(10),
    @IP varchar(20),
    @AcctSessionID varchar(256),
    @CalledStationID varchar(256),
    @StartTime datetime
AS
BEGIN
    INSERT INTO Connected (LoginID, NasIP, NasPort, IP, AcctSessionID, CalledStationID, StartTime,
        LastUpdated, Minutes, Upload, Download)
    VALUES (@LoginID, @NasIP, @NasPort, @IP, @AcctSessionID, @CalledStationID, @StartTime,
        @StartTime, 0, 0, 0)
END
GO

-- Interim-Update: @Minutes carries the session seconds; Minutes keeps seconds when @BySeconds
-- is 1, whole minutes otherwise.
CREATE PROCEDURE SetInterim
    @LoginID nvarchar(100),
    @NasIP varchar(20),
    @NasPort varchar(10),
    @AcctSessionID varchar(256),
    @Minutes int,
    @Download decimal(20,0),
    @Upload decimal(20,0),
    @UpdateTime datetime,
    @BySeconds int
AS
BEGIN
    IF @BySeconds = 0 SET @Minutes = @Minutes / 60
    UPDATE Connected SET Minutes = @Minutes, Download = @Download, Upload = @Upload,
        LastUpdated = @UpdateTime
    WHERE LoginID = @LoginID AND NasIP = @NasIP AND NasPort = @NasPort
        AND AcctSessionID = @AcctSessionID
END
GO

-- The session is no longer an open connection.
CREATE PROCEDURE SetDisconnect
    @LoginID nvarchar(100),
    @NasIP varchar(20),
    @NasPort varchar(10),
    @AcctSessionID varchar(256),
    @StopTime datetime,
    @Seconds int
AS
BEGIN
    DELETE FROM Connected
    WHERE LoginID = @LoginID AND NasIP = @NasIP AND NasPort = @NasPort
        AND AcctSessionID = @AcctSessionID
END
GO

-- Accounting-Stop: records the session in Usage and returns what it is charged on. The session
-- (@Minutes seconds up to @StopTime) is split into period 1, the service's StartTime..EndTime of
-- each day, and period 2, the rest. Seconds1/Seconds2 are seconds when @BySeconds is 1, else
-- started minutes; a period used costs at least its MinTime/MinTime2. Bandwidth is in KBytes.
CREATE PROCEDURE SetStop
    @LoginID nvarchar(100),
    @VoIP bit,
    @DialedNumber varchar(50),
    @CallingStationID varchar(50),
    @FramedIPAddress varchar(20),
    @AcctSessionId varchar(256),
    @Cause int,
    @Minutes int,
    @Download decimal(20,0),
    @Upload decimal(20,0),
    @StopTime datetime,
    @BySeconds int
AS
BEGIN
    DECLARE @CustomerID int, @ServiceID int, @Start datetime, @PeriodStart int, @PeriodEnd int,
        @StartInPeriod int, @StopInPeriod int,
        @Seconds1 int, @Seconds2 int, @MinTime int, @MinTime2 int, @Bandwidth int,
        @KByteFee decimal(18,4), @MinuteFee1 decimal(18,4), @MinuteFee2 decimal(18,4),
        @EnableSurcharges bit
    SELECT @CustomerID = C.ID, @ServiceID = C.ServiceID
    FROM Logins L JOIN Customers C ON C.ID = L.CustomerID WHERE L.LoginID = @LoginID
    IF @CustomerID IS NULL RETURN

    SELECT @PeriodStart = 0, @PeriodEnd = 0, @MinTime = 0, @MinTime2 = 0, @KByteFee = 0, @MinuteFee1 = 0,
        @MinuteFee2 = 0, @EnableSurcharges = 0
    SELECT @PeriodStart = DATEPART(hour, StartTime) * 3600 + DATEPART(minute, StartTime) * 60 + DATEPART(second, StartTime),
        @PeriodEnd = DATEPART(hour, EndTime) * 3600 + DATEPART(minute, EndTime) * 60 + DATEPART(second, EndTime),
        @MinTime = MinTime, @MinTime2 = MinTime2, @KByteFee = KByteFee, @MinuteFee1 = MinuteFee,
        @MinuteFee2 = MinuteFee2, @EnableSurcharges = EnableSurcharges
    FROM Services WHERE ID = @ServiceID
    IF @PeriodEnd < @PeriodStart SET @PeriodEnd = @PeriodStart
    IF @VoIP = 1
        SELECT @MinuteFee1 = Price, @MinuteFee2 = Price FROM VoIPPrices
        WHERE ServiceID = @ServiceID AND CountryCode = SUBSTRING(@DialedNumber, 1, LEN(CountryCode))
        ORDER BY LEN(CountryCode)

    -- period-1 seconds: the window of every midnight passed, less the part before the start
    -- and after the stop
    SET @Start = DATEADD(second, -@Minutes, @StopTime)
    SET @StartInPeriod = DATEPART(hour, @Start) * 3600 + DATEPART(minute, @Start) * 60 + DATEPART(second, @Start) - @PeriodStart
    SET @StopInPeriod = DATEPART(hour, @StopTime) * 3600 + DATEPART(minute, @StopTime) * 60 + DATEPART(second, @StopTime) - @PeriodStart
    IF @StartInPeriod < 0 SET @StartInPeriod = 0
    IF @StartInPeriod > @PeriodEnd - @PeriodStart SET @StartInPeriod = @PeriodEnd - @PeriodStart
    IF @StopInPeriod < 0 SET @StopInPeriod = 0
    IF @StopInPeriod > @PeriodEnd - @PeriodStart SET @StopInPeriod = @PeriodEnd - @PeriodStart
    SET @Seconds1 = DATEDIFF(day, @Start, @StopTime) * (@PeriodEnd - @PeriodStart) + @StopInPeriod - @StartInPeriod
    SET @Seconds2 = @Minutes - @Seconds1
    IF @BySeconds = 0
    BEGIN
        SET @Seconds1 = (@Seconds1 + 59) / 60
        SET @Seconds2 = (@Seconds2 + 59) / 60
    END
    IF @Seconds1 > 0 AND @Seconds1 < @MinTime SET @Seconds1 = @MinTime
    IF @Seconds2 > 0 AND @Seconds2 < @MinTime2 SET @Seconds2 = @MinTime2
    SET @Bandwidth = (@Download + @Upload + 1023) / 1024

    INSERT INTO Usage (CustomerID, ServiceID, LoginID, StartTime, StopTime, Seconds, Seconds1,
        Seconds2, Download, Upload, Bandwidth, Cause, DialedNumber, CallingStationID,
        FramedIPAddress, AcctSessionId, VoIP)
    VALUES (@CustomerID, @ServiceID, @LoginID, @Start, @StopTime, @Minutes, @Seconds1,
        @Seconds2, @Download, @Upload, @Bandwidth, @Cause, @DialedNumber, @CallingStationID,
        @FramedIPAddress, @AcctSessionId, @VoIP)

    SELECT @CustomerID AS CustomerID, @ServiceID AS ServiceID, @Bandwidth AS Bandwidth,
        @KByteFee AS KByteFee, @Seconds1 AS Seconds1, @Seconds2 AS Seconds2,
        @MinuteFee1 AS MinuteFee1, @MinuteFee2 AS MinuteFee2, @EnableSurcharges AS EnableSurcharges
END
GO

CREATE PROCEDURE DecreaseBalance
    @CustomerID int,
    @UsageAmount decimal(18,4)
AS
BEGIN
    UPDATE Customers SET Balance = Balance - @UsageAmount WHERE ID = @CustomerID
END
GO

-- Reply attributes: the service's general ones, those of @PeriodID, then the customer's own;
-- a CoA (@forCoA = 1) re-sends only those of the period.
CREATE PROCEDURE GetCustomAttributes
    @ServiceID bigint,
    @CustomerID bigint,
    @PeriodID bigint,
    @forCoA bit
AS
BEGIN
    SELECT AttribName, AttribValue, EvaluateAttribName, EvaluateType, EvaluateValue
    FROM CustomAttribs
    WHERE ((ServiceID = @ServiceID AND ISNULL(CustomerID, 0) = 0) OR CustomerID = @CustomerID)
        AND (PeriodID = @PeriodID OR (PeriodID IS NULL AND @forCoA = 0))
    ORDER BY ISNULL(CustomerID, 0), ISNULL(PeriodID, 0), ID
END
GO

CREATE PROCEDURE WriteLogEntry
    @Message varchar(100),
    @ErrorID int
AS
BEGIN
    INSERT INTO ErrorLog ([Date], Message, ErrorID) VALUES (GETDATE(), @Message, @ErrorID)
    SELECT SCOPE_IDENTITY() AS ID
END
GO

CREATE PROCEDURE WriteLogEntryExt
    @Message varchar(200),
    @Client varchar(30),
    @ErrorID int
AS
BEGIN
    INSERT INTO ErrorLog ([Date], Message, Client, ErrorID) VALUES (GETDATE(), @Message, @Client, @ErrorID)
    SELECT SCOPE_IDENTITY() AS ID
END
GO

-- Open connections with no interim update for three interim intervals.
CREATE PROCEDURE DisconnectedUsers
    @AcctInterimInterval int,
    @CurrentDate datetime
AS
BEGIN
    SELECT LoginID, NasIP, NasPort, IP, AcctSessionID, LastUpdated, Minutes, Upload, Download
    FROM Connected
    WHERE LastUpdated < DATEADD(second, -3 * @AcctInterimInterval, @CurrentDate)
END
GO

-- Upkeep: the monthly fee once on the service's billing day, the maintenance fee every
-- MaintenanceDays days from the customer's start date.
CREATE PROCEDURE Maintenance
    @CurrentDate datetime
AS
BEGIN
    UPDATE Customers
    SET Balance = Balance - (SELECT MonthlyFee FROM Services WHERE ID = Customers.ServiceID),
        LastBillingDate = @CurrentDate
    WHERE Disable = 0 AND Deleted = 0 AND EndDate > @CurrentDate
        AND ServiceID IN (SELECT ID FROM Services
                          WHERE MonthlyFee > 0 AND BillingDay = DATEPART(day, @CurrentDate))
        AND (LastBillingDate IS NULL OR LastBillingDate < DATEADD(day, -1, @CurrentDate))

    UPDATE Customers
    SET Balance = Balance - (SELECT MaintenanceFee FROM Services WHERE ID = Customers.ServiceID),
        LastMaintenanceDate = @CurrentDate
    WHERE Disable = 0 AND Deleted = 0 AND EndDate > @CurrentDate
        AND ServiceID IN (SELECT ID FROM Services WHERE MaintenanceFee > 0 AND MaintenanceDays > 0)
        AND ISNULL(LastMaintenanceDate, StartDate) <= DATEADD(day,
            -(SELECT MaintenanceDays FROM Services WHERE ID = Customers.ServiceID), @CurrentDate)
END
GO

-- Open connections with their customer and service, for the Disconnect-Message and CoA checks.
CREATE PROCEDURE ConnectedUsersToCheck
    @CurrentDate datetime
AS
BEGIN
    SELECT N.LoginID, N.IP, N.NasIP, N.NasPort, N.AcctSessionID, N.CalledStationID, N.StartTime,
        C.Balance, S.StartTime AS ServiceStart, S.EndTime AS ServiceEnd, S.MinuteFee, S.MinuteFee2,
        S.KByteFee, C.EndDate AS ExpirationDate, S.BillingModel
    FROM Connected N JOIN Logins L ON L.LoginID = N.LoginID
        JOIN Customers C ON C.ID = L.CustomerID
        JOIN Services S ON S.ID = C.ServiceID
    WHERE N.StartTime <= @CurrentDate
END
GO
