CREATE TABLE BaseVersion (BaseVersion VARCHAR(20));
CREATE TABLE etdsLiveUpdate (LiveUpdateNo INT, Description VARCHAR(500), DateOfLiveUpdate DATETIME);
