-- The template project's database (data\project.sdf), built from this text by build.sh. A new
-- project starts as a copy of it.

CREATE TABLE [_Properties] (
    [property] nvarchar(255) COLLATE NOCASE,
    [value] ntext COLLATE NOCASE);

CREATE TABLE [_Users] (
    [username] nvarchar(255) COLLATE NOCASE,
    [password] nvarchar(255) COLLATE NOCASE,
    [full name] nvarchar(255) COLLATE NOCASE,
    [security group] nvarchar(255) COLLATE NOCASE,
    [author] nvarchar(10) COLLATE NOCASE);

CREATE TABLE [_SecurityGroups] (
    [security group] nvarchar(255) COLLATE NOCASE,
    [defaultskin] nvarchar(255) COLLATE NOCASE,
    [tools] BIT, [publish] BIT, [edit pages] BIT, [publish pages] BIT, [add pages] BIT,
    [delete pages] BIT, [edit page properties] BIT, [approve comments] BIT, [edit value lists] BIT,
    [manage users] BIT, [manage security groups] BIT, [manage variables] BIT,
    [manage page templates] BIT, [manage translations] BIT, [manage properties] BIT,
    [manage skins] BIT, [manage styles] BIT);

CREATE TABLE [_DatasetSecurity] (
    [security group] nvarchar(255) COLLATE NOCASE,
    [dataset] nvarchar(255) COLLATE NOCASE,
    [add] BIT, [edit] BIT, [delete] BIT, [find] BIT, [view] BIT);

CREATE TABLE [_FileFolderPermissions] (
    [security group] nvarchar(255) COLLATE NOCASE,
    [filefolder] nvarchar(255) COLLATE NOCASE,
    [add] BIT, [delete] BIT);

CREATE TABLE [_HelpPages] (
    [ID] nvarchar(255) COLLATE NOCASE,
    [PageName] nvarchar(255) COLLATE NOCASE,
    [html] ntext COLLATE NOCASE,
    [DraftHTML] ntext COLLATE NOCASE,
    [type] nvarchar(50) COLLATE NOCASE,
    [status] nvarchar(50) COLLATE NOCASE,
    [keywords] ntext COLLATE NOCASE,
    [created by] nvarchar(255) COLLATE NOCASE,
    [created date] datetime,
    [modified by] nvarchar(255) COLLATE NOCASE,
    [modified date] datetime,
    [views] int,
    [RateCount] FLOAT,
    [RateScore] FLOAT);

CREATE TABLE [_Comments] (
    [ID] INTEGER PRIMARY KEY AUTOINCREMENT,
    [pageid] nvarchar(255) COLLATE NOCASE,
    [comment] ntext COLLATE NOCASE,
    [created date] datetime,
    [status] nvarchar(50) COLLATE NOCASE,
    [helpful] nvarchar(50) COLLATE NOCASE,
    [username] nvarchar(255) COLLATE NOCASE,
    [fullname] nvarchar(255) COLLATE NOCASE);

CREATE TABLE [_contents] (
    [name] nvarchar(255) COLLATE NOCASE,
    [contents xml] ntext COLLATE NOCASE);

CREATE TABLE [_Variables] (
    [variable name] nvarchar(255) COLLATE NOCASE,
    [variable value] ntext COLLATE NOCASE);

CREATE TABLE [_ListItems] (
    [ID] INTEGER PRIMARY KEY AUTOINCREMENT,
    [dataset] nvarchar(255) COLLATE NOCASE,
    [field] nvarchar(255) COLLATE NOCASE,
    [value] ntext COLLATE NOCASE);

CREATE TABLE [_ActivityLog] (
    [time] datetime,
    [pageid] nvarchar(255) COLLATE NOCASE,
    [user] nvarchar(255) COLLATE NOCASE,
    [IP Address] nvarchar(50) COLLATE NOCASE,
    [action] nvarchar(255) COLLATE NOCASE,
    [description] ntext COLLATE NOCASE);

INSERT INTO [_Properties] ([property], [value]) VALUES
    ('Template Name', 'Help System'),
    ('Default Skin', 'indigo'),
    ('Startup Page', 'welcome'),
    ('Help Format', 'FRAMES'),
    ('Default Search Condition', 'All Words'),
    ('Draft Mode', 'Off'),
    ('Allow Scripts', 'False'),
    ('Default Comment Status', 'Visible'),
    ('Restricted', 'False');

INSERT INTO [_Users] ([username], [password], [full name], [security group], [author]) VALUES
    ('admin', '', 'Administrator', 'Admin', 'True'),
    ('public', '', 'Public', 'Public', 'False');

INSERT INTO [_SecurityGroups] VALUES
    ('Admin', '[Default]', 'True', 'True', 'True', 'True', 'True', 'True', 'True', 'True', 'True',
     'True', 'True', 'True', 'True', 'True', 'True', 'True', 'True'),
    ('Public', '[Default]', 'False', 'False', 'False', 'False', 'False', 'False', 'False', 'False',
     'False', 'False', 'False', 'False', 'False', 'False', 'False', 'False', 'False');

INSERT INTO [_contents] ([name], [contents xml]) VALUES ('help contents',
'<Tree><Node Text="Welcome" Value="welcome" />' ||
'<Node Text="Admin" Value="=admin=" ImageUrl="../_engine/images/pageicon_admin.png" ExpandedImageUrl="../_engine/images/pageicon_admin.png">' ||
'<Node Text="PDF Manual" Value="pdf_template" ImageUrl="images/pageicon_pdf.png" ExpandedImageUrl="images/pageicon_pdf.png">' ||
'<Node Text="Headers and Footers" Value="pdf_headers_and_footers" />' ||
'<Node Text="Cover Page" Value="pdf_cover_page" />' ||
'<Node Text="Table of Contents" Value="pdf_contents" />' ||
'<Node Text="(Help Pages)" Value="(help_pages)" />' ||
'<Node Text="Index" Value="pdf_index" /></Node>' ||
'<Node Text="Word Manual" Value="word_template" ImageUrl="images/pageicon_word.png" ExpandedImageUrl="images/pageicon_word.png">' ||
'<Node Text="Cover Page" Value="word_cover_page" />' ||
'<Node Text="(Help Pages)" Value="(help_pages)" /></Node>' ||
'<Node Text="Reports" Value="admin__reports" ImageUrl="../_engine/images/pageicon_piechart.png" ExpandedImageUrl="../_engine/images/pageicon_piechart.png">' ||
'<Node Text="Unused Images" Value="admin_unused_images" ImageUrl="../_engine/images/pageicon_piechart.png" ExpandedImageUrl="../_engine/images/pageicon_piechart.png" externalURL="../_engine/reports_unusedimages.aspx?projectname=[project name]" type="system_report"/>' ||
'<Node Text="Pending Comments" Value="admin_pending_comments" ImageUrl="../_engine/images/pageicon_piechart.png" ExpandedImageUrl="../_engine/images/pageicon_piechart.png" externalURL="../_engine/reports_pendingcomments.aspx?projectname=[project name]" type="system_report"/>' ||
'<Node Text="Orphaned Pages" Value="admin_orphaned_pages" ImageUrl="../_engine/images/pageicon_piechart.png" ExpandedImageUrl="../_engine/images/pageicon_piechart.png" externalURL="../_engine/reports_orphanedpages.aspx?projectname=[project name]" type="system_report"/>' ||
'<Node Text="Report List" Value="reports" ImageUrl="../_engine/images/pageicon_piechart.png" ExpandedImageUrl="../_engine/images/pageicon_piechart.png" /></Node>' ||
'</Node></Tree>');

INSERT INTO [_HelpPages] ([ID], [PageName], [html], [type], [created by], [created date], [modified by], [modified date]) VALUES
    ('welcome', 'Welcome', '<h1>Welcome</h1><p>This is the start page of your help system. Edit it, and add pages to the contents.</p>', '', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime')),
    ('help_page', 'Help Page', '<h1>[page name]</h1><p>Type the text of the page here.</p>', 'template', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime')),
    ('pdf_headers_and_footers', 'Headers and Footers', '<table width="100%"><tr><td id="header_left">[chapter name]</td><td id="header_right" align="right">[project name]</td></tr><tr><td id="footer_left">[project name]</td><td id="footer_right" align="right">Page [page number]</td></tr></table>', 'admin', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime')),
    ('pdf_cover_page', 'Cover Page', '<p><img src="images/pdf coverpage heading.png" /></p><h1>[pdf title]</h1>', 'admin', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime')),
    ('pdf_contents', 'Table of Contents', '<h2>Contents</h2>[Table of Contents]', 'admin', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime')),
    ('pdf_index', 'Index', '<h2>Index</h2>', 'admin', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime')),
    ('word_cover_page', 'Cover Page', '<p><img src="images/word_coverpage.jpg" /></p><h1>[project name]</h1>', 'admin', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime')),
    ('admin__reports', 'Reports', '<h1>Reports</h1>[Report List]', 'admin', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime'));

-- The page that page.aspx?pageid=reports shows: the report list, and a report of _engine\reports\ with &sys=.
INSERT INTO [_HelpPages] ([ID], [PageName], [html], [type], [created by], [created date], [modified by], [modified date]) VALUES
    ('reports', 'Report List', '<h1>Reports</h1>[Report List]', 'admin', 'admin', datetime('now', 'localtime'), 'admin', datetime('now', 'localtime'));
