-- The engine's database (config\Application.sdf), built from this text by build.sh.

CREATE TABLE [_ApplicationProperties] (
    [name] nvarchar(255) COLLATE NOCASE,
    [value] ntext COLLATE NOCASE);

CREATE TABLE [_Accounts] (
    [AccountName] nvarchar(255) COLLATE NOCASE,
    [password] nvarchar(255) COLLATE NOCASE,
    [full name] nvarchar(255) COLLATE NOCASE,
    [company] nvarchar(255) COLLATE NOCASE,
    [code] nvarchar(255) COLLATE NOCASE,
    [hosted edition] nvarchar(255) COLLATE NOCASE,
    [Hosted Trial Start] datetime);

INSERT INTO [_ApplicationProperties] ([name], [value]) VALUES ('Application Name', 'SolveFen');
INSERT INTO [_ApplicationProperties] ([name], [value]) VALUES ('Application Version', '6');
