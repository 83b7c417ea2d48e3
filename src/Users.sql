CREATE TABLE Users (Username varchar(50) PRIMARY KEY, Password varchar(50));
