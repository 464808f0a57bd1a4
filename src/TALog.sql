-- History entries written by DatabaseTraceListener (the date arrives as text).
CREATE TABLE TALog (
    Task      VARCHAR(255),
    Operator  VARCHAR(255),
    EntryDate VARCHAR(255),
    Notes     VARCHAR(1024)
);
