-- torvelin database schema (SQL Server dialect). Batches are separated by lines holding only GO.
-- Run once on a new, empty database; locally stubs/SqlServer/pg.sh runs it through the stand-in
-- (dotnet stubs/SqlServer/bin/SqlServer.dll --init src/App_Data/torvelin.sql).
-- Columns that the code reads as String or Integer are NOT NULL with a default, so reads never meet NULL.

CREATE TABLE [rjb] (
 [r_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [r_mc] nvarchar(50) NOT NULL DEFAULT (''),
 [r_sbm] nvarchar(50) NOT NULL,
 [r_bb] nvarchar(50) NOT NULL DEFAULT (''),
 [r_gxdz] nvarchar(255) NOT NULL DEFAULT (''),
 [r_xytz] ntext NOT NULL DEFAULT (''),
 [r_gg] ntext NOT NULL DEFAULT (''),
 [r_jtsj] ntext NOT NULL DEFAULT (''),
 [r_zt] int NOT NULL DEFAULT (0),
 [r_zcms] int NOT NULL DEFAULT (0),
 [r_bdms] int NOT NULL DEFAULT (0),
 [r_sy] int NOT NULL DEFAULT (0),
 [r_sysj] int NOT NULL DEFAULT (0),
 [r_szby] bit NOT NULL DEFAULT (0),
 [r_zssj] int NOT NULL DEFAULT (0),
 [r_gxfs] bit NOT NULL DEFAULT (0),
 [r_xyzt] int NOT NULL DEFAULT (0),
 [r_zbksj] int NOT NULL DEFAULT (0),
 [r_tgtime1] int NOT NULL DEFAULT (0),
 [r_tgtime2] int NOT NULL DEFAULT (0),
 [r_more] int NOT NULL DEFAULT (0),
 [r_jbms] int NOT NULL DEFAULT (0),
 [r_sszz] nvarchar(50) NOT NULL DEFAULT ('')
)
GO
CREATE UNIQUE INDEX [IX_rjb_sbm] ON [rjb] ([r_sbm])
GO

CREATE TABLE [yhb] (
 [y_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [y_zh] nvarchar(255) NOT NULL,
 [y_mm] nvarchar(255) NOT NULL DEFAULT (''),
 [y_jqm] nvarchar(255) NOT NULL DEFAULT (''),
 [y_ip] nvarchar(50) NOT NULL DEFAULT (''),
 [y_dq] datetime NOT NULL DEFAULT (getdate()),
 [y_ssrj] nvarchar(50) NOT NULL,
 [y_bz] nvarchar(255) NOT NULL DEFAULT (''),
 [y_zt] int NOT NULL DEFAULT (1),
 [y_lx] bit NOT NULL DEFAULT (0),
 [y_zx] bit NOT NULL DEFAULT (0),
 [y_cz] datetime NOT NULL DEFAULT (getdate()),
 [y_jubing] datetime NOT NULL DEFAULT (getdate()),
 [y_jbsj] datetime NOT NULL DEFAULT (getdate()),
 [y_ssdl] nvarchar(50) NOT NULL DEFAULT (''),
 [y_ed] bigint NOT NULL DEFAULT (0),
 [y_pl] int NOT NULL DEFAULT (0),
 [y_bz2] nvarchar(255) NOT NULL DEFAULT (''),
 [y_fjsx] nvarchar(255) NOT NULL DEFAULT (''),
 [y_ds] int NOT NULL DEFAULT (0),
 [y_jbcs] int NOT NULL DEFAULT (0),
 [y_bdbz] nvarchar(255) NOT NULL DEFAULT (''),
 [y_zdy] nvarchar(255) NOT NULL DEFAULT ('')
)
GO
CREATE UNIQUE INDEX [IX_yhb_zh] ON [yhb] ([y_ssrj], [y_zh])
GO

CREATE TABLE [kb] (
 [k_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [k_km] nvarchar(50) NOT NULL,
 [k_sj] int NOT NULL DEFAULT (0),
 [k_zkr] nvarchar(50) NOT NULL DEFAULT (''),
 [k_ssrj] nvarchar(50) NOT NULL,
 [k_bz] nvarchar(255) NOT NULL DEFAULT (''),
 [k_fk] int NOT NULL DEFAULT (1),
 [k_zksj] datetime NOT NULL DEFAULT (getdate()),
 [k_ds] int NOT NULL DEFAULT (0),
 [k_jbcs] int NOT NULL DEFAULT (0),
 [k_fjsx] nvarchar(255) NOT NULL DEFAULT ('')
)
GO
CREATE UNIQUE INDEX [IX_kb_km] ON [kb] ([k_ssrj], [k_km])
GO

CREATE TABLE [glb] (
 [g_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [g_zh] nvarchar(50) NOT NULL,
 [g_mm] nvarchar(50) NOT NULL,
 [g_dj] decimal(18,2) NOT NULL DEFAULT (10),
 [g_yue] money NOT NULL DEFAULT (0),
 [g_yxf] money NOT NULL DEFAULT (0),
 [g_bz] nvarchar(255) NOT NULL DEFAULT (''),
 [g_zt] bit NOT NULL DEFAULT (0),
 [g_lx] int NOT NULL DEFAULT (0),
 [g_ssrj] nvarchar(4000) NOT NULL DEFAULT (''),
 [g_tjzd] bit NOT NULL DEFAULT (0),
 [g_sjdl] nvarchar(50) NOT NULL DEFAULT ('')
)
GO
CREATE UNIQUE INDEX [IX_glb_zh] ON [glb] ([g_zh])
GO

CREATE TABLE [ajg] (
 [a_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [a_klmc] nvarchar(50) NOT NULL,
 [a_klsj] int NOT NULL DEFAULT (0),
 [a_klssrj] nvarchar(50) NOT NULL,
 [a_kljg] money NOT NULL DEFAULT (0),
 [a_klkt] nvarchar(50) NOT NULL DEFAULT (''),
 [a_zt] int NOT NULL DEFAULT (0),
 [a_klws] int NOT NULL DEFAULT (0),
 [a_klssdl] nvarchar(50) NOT NULL DEFAULT (''),
 [a_klfjsx] nvarchar(255) NOT NULL DEFAULT (''),
 [a_klds] int NOT NULL DEFAULT (0),
 [a_kljbcs] int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [jb] (
 [j_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [j_czk] nvarchar(255) NOT NULL DEFAULT (''),
 [j_yhzh] nvarchar(255) NOT NULL DEFAULT (''),
 [j_sj] int NOT NULL DEFAULT (0),
 [j_dqsj] datetime NULL,
 [j_zkr] nvarchar(50) NOT NULL DEFAULT (''),
 [j_ssrj] nvarchar(50) NOT NULL DEFAULT (''),
 [j_szby] bit NOT NULL DEFAULT (0),
 [j_czsj] datetime NOT NULL DEFAULT (getdate()),
 [j_bz] nvarchar(255) NOT NULL DEFAULT (''),
 [j_ds] int NOT NULL DEFAULT (0)
)
GO

CREATE TABLE [jdlog] (
 [l_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [l_time] datetime NULL DEFAULT (getdate()),
 [l_ssrj] nvarchar(50) NULL DEFAULT (''),
 [l_ip] nvarchar(50) NULL DEFAULT (''),
 [l_user] nvarchar(50) NULL DEFAULT (''),
 [l_mark] nvarchar(255) NULL DEFAULT ('')
)
GO

CREATE TABLE [adlog] (
 [d_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [d_time] datetime NULL DEFAULT (getdate()),
 [d_ssrj] nvarchar(50) NULL DEFAULT (''),
 [d_ip] nvarchar(50) NULL DEFAULT (''),
 [d_user] nvarchar(50) NULL DEFAULT (''),
 [d_mark] nvarchar(255) NULL DEFAULT ('')
)
GO

CREATE TABLE [jdblack] (
 [b_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [b_user] nvarchar(255) NOT NULL DEFAULT (''),
 [b_jqm] nvarchar(255) NOT NULL DEFAULT (''),
 [b_ip] nvarchar(50) NOT NULL DEFAULT (''),
 [b_so] nvarchar(255) NOT NULL DEFAULT (''),
 [b_ssrj] nvarchar(50) NOT NULL DEFAULT ('')
)
GO

CREATE TABLE [sylb] (
 [s_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [s_ssrj] nvarchar(50) NOT NULL,
 [s_jqm] nvarchar(255) NOT NULL,
 [s_ip] nvarchar(50) NOT NULL DEFAULT (''),
 [s_jsjm] nvarchar(255) NOT NULL DEFAULT (''),
 [s_mac] nvarchar(255) NOT NULL DEFAULT (''),
 [s_yycs] int NOT NULL DEFAULT (1),
 [s_zhsysj] datetime NOT NULL DEFAULT (getdate())
)
GO

CREATE TABLE [zdfh] (
 [z_id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
 [z_sbm] nvarchar(50) NOT NULL,
 [z_sid] nvarchar(50) NOT NULL,
 [z_sbh] nvarchar(50) NOT NULL DEFAULT (''),
 [z_ddjg] nvarchar(50) NOT NULL DEFAULT (''),
 [z_zjsj] int NOT NULL DEFAULT (0),
 [z_csr] nvarchar(50) NOT NULL DEFAULT (''),
 [z_appkey] nvarchar(255) NOT NULL DEFAULT (''),
 [z_appsecret] nvarchar(255) NOT NULL DEFAULT (''),
 [z_skey] nvarchar(255) NOT NULL DEFAULT (''),
 [z_papi] nvarchar(255) NOT NULL DEFAULT (''),
 [z_bz] nvarchar(255) NOT NULL DEFAULT ('')
)
GO

-- the first administrator: admin / admin888 (g_mm is the lowercase MD5 hex of the UTF-8 password)
INSERT INTO [glb] ([g_zh], [g_mm], [g_dj], [g_yue], [g_yxf], [g_bz], [g_zt], [g_lx], [g_ssrj], [g_tjzd], [g_sjdl])
VALUES (N'admin', N'7fef6171469e80d32c0559f88b377245', 10, 0, 0, N'', 0, 1, N'', 1, N'')
GO
