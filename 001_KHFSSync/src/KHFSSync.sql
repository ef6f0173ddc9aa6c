-- The tables that KHFSSync reads: the file-sharing servers, the share folders of each server
-- that belong to a matter, the matters (with the flag that asks for a file-share refresh) and
-- their clients.

CREATE TABLE [dbo].[FileSharingServers] (
    [id] INT NOT NULL PRIMARY KEY,
    [ServerName] NVARCHAR(100) NOT NULL,
    [ServerDocFolderID] INT NOT NULL,
    [RootFolder] NVARCHAR(100) NOT NULL,
    [CollabFolder] NVARCHAR(100) NULL,
    [Hostname] NVARCHAR(100) NOT NULL,
    [Username] NVARCHAR(200) NOT NULL,
    [Password] NVARCHAR(200) NOT NULL,
    [ClientID] NVARCHAR(200) NOT NULL,
    [ClientSecret] NVARCHAR(200) NOT NULL,
    [ProxyType] INT NOT NULL DEFAULT 0,
    [ProxyServer] NVARCHAR(200) NULL,
    [ProxyPort] INT NULL
);

CREATE TABLE [dbo].[Clients] (
    [Code] NVARCHAR(20) NOT NULL PRIMARY KEY,
    [Name] NVARCHAR(200) NOT NULL
);

CREATE TABLE [dbo].[Matters] (
    [Code] NVARCHAR(20) NOT NULL PRIMARY KEY,
    [Description] NVARCHAR(200) NOT NULL,
    [ClientCode] NVARCHAR(20) NOT NULL REFERENCES [Clients] ([Code]),
    [FSSRefresh] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [dbo].[FileSharingMatterFolders] (
    [ServerID] INT NOT NULL REFERENCES [FileSharingServers] ([id]),
    [ShareFolderID] NVARCHAR(100) NOT NULL,
    [MatterCode] NVARCHAR(20) NOT NULL REFERENCES [Matters] ([Code]),
    PRIMARY KEY ([ServerID], [ShareFolderID])
);
