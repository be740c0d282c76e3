-- The reporting database (MySQL) that TorbeVioModel maps.
CREATE TABLE ru_Customers (
    CustomerID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    FirstName VARCHAR(100),
    LastName VARCHAR(100),
    Email VARCHAR(255),
    BusinessName VARCHAR(255),
    LoginEmail VARCHAR(255),
    LoginPassword VARCHAR(255),
    Licences INT,
    is30DayTrial TINYINT(1) NOT NULL DEFAULT 0,
    SignUpDate DATETIME
);

CREATE TABLE ru_Customers_Location (
    LocationID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    CustomerID BIGINT NOT NULL,
    LocationName VARCHAR(255),
    FOREIGN KEY (CustomerID) REFERENCES ru_Customers (CustomerID)
);

CREATE TABLE ru_Metric_PeopleCounter (
    PeopleCounterID BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    EntryTime DATETIME(3),
    LocationID BIGINT NOT NULL,
    INDEX (LocationID, EntryTime)
);
