-- Base de dades de FensaDex (SQL Server). Lots separats per GO.

CREATE TABLE Usuari (
    id NVARCHAR(10) NOT NULL PRIMARY KEY,
    nom NVARCHAR(50),
    cognom1 NVARCHAR(50),
    cognom2 NVARCHAR(50),
    grupProfesional SMALLINT,
    contrasenya NVARCHAR(50)
);
CREATE TABLE TbSexe (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE TbTipusDocIdentificador (id SMALLINT NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE TbProvincia (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE TbPoblacio (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100), idProvincia NVARCHAR(10));
CREATE TABLE TbBox (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE TbNRU (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE TbProcedencia (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE TbEntitatPagadora (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE TbDestiAlta (id NVARCHAR(10) NOT NULL PRIMARY KEY, descripcio NVARCHAR(100));
CREATE TABLE Pacient (
    id NVARCHAR(10) NOT NULL PRIMARY KEY,
    nom NVARCHAR(50),
    cognom1 NVARCHAR(50),
    cognom2 NVARCHAR(50),
    dataNaixement DATETIME,
    idSexe NVARCHAR(10),
    idPoblacio NVARCHAR(10),
    codiPostal NVARCHAR(10),
    adreça NVARCHAR(200),
    CIP NVARCHAR(20),
    NSS NVARCHAR(20),
    tipusDocIdentificador SMALLINT,
    numeroDocIdentificador NVARCHAR(20)
);
CREATE TABLE Urgencia (
    id NVARCHAR(10) NOT NULL PRIMARY KEY,
    dataHoraInici DATETIME,
    orientacioDiagnostica NVARCHAR(MAX),
    idProcedencia NVARCHAR(10),
    idEntitatPagadora NVARCHAR(10),
    dataHoraFi DATETIME,
    idDestiAlta NVARCHAR(10),
    idPacient NVARCHAR(10)
);
CREATE TABLE Triatge (
    id NVARCHAR(10) NOT NULL PRIMARY KEY,
    idUrgencia NVARCHAR(10),
    dataHora DATETIME,
    idBox NVARCHAR(10),
    NRU NVARCHAR(10),
    idInfermera NVARCHAR(10)
);
CREATE TABLE Constants (
    id NVARCHAR(10) NOT NULL PRIMARY KEY,
    idUrgencia NVARCHAR(10),
    dataHora DATETIME,
    tensioArterialSistolica SMALLINT,
    tensioArterialDiastolica SMALLINT,
    temperaturaAxilar SMALLINT,
    temperaturaRectal SMALLINT,
    frequenciaCardiaca SMALLINT,
    frequenciaVentricular SMALLINT,
    idInfermera NVARCHAR(10)
);
CREATE TABLE InformeAssistencial (
    idUrgencia NVARCHAR(10) NOT NULL PRIMARY KEY,
    antecedents NVARCHAR(MAX),
    malaltiaActual NVARCHAR(MAX),
    medicacioActual NVARCHAR(MAX),
    alergies NVARCHAR(MAX),
    recomanacions NVARCHAR(MAX),
    tractaments NVARCHAR(MAX),
    exploracio NVARCHAR(MAX),
    evolucio NVARCHAR(MAX),
    analitica NVARCHAR(MAX),
    radiologia NVARCHAR(MAX),
    idMetge NVARCHAR(10)
);
-- Darrer número donat per GetNumerador a cada taula.
CREATE TABLE Numerador (taula NVARCHAR(20) NOT NULL PRIMARY KEY, darrer INT NOT NULL);
GO

INSERT INTO Numerador (taula, darrer) VALUES ('Pacient', 0), ('Urgencia', 0), ('Triatge', 0), ('Constants', 0);
INSERT INTO TbSexe (id, descripcio) VALUES ('H', N'Home'), ('D', N'Dona'), ('I', N'Indeterminat');
INSERT INTO TbTipusDocIdentificador (id, descripcio) VALUES (1, N'DNI'), (2, N'NIE'), (3, N'Passaport');
INSERT INTO TbProvincia (id, descripcio) VALUES ('08', N'Barcelona'), ('17', N'Girona'), ('25', N'Lleida'), ('43', N'Tarragona');
INSERT INTO TbPoblacio (id, descripcio, idProvincia) VALUES
    ('08019', N'Barcelona', '08'), ('08101', N'L''Hospitalet de Llobregat', '08'), ('08279', N'Terrassa', '08'),
    ('17079', N'Girona', '17'), ('17066', N'Figueres', '17'),
    ('25120', N'Lleida', '25'), ('25203', N'Tàrrega', '25'),
    ('43148', N'Tarragona', '43'), ('43123', N'Reus', '43');
INSERT INTO TbBox (id, descripcio) VALUES ('B1', N'Box 1'), ('B2', N'Box 2'), ('B3', N'Box 3'), ('SE', N'Sala d''espera'), ('CR', N'Crítics');
INSERT INTO TbNRU (id, descripcio) VALUES ('1', N'1 - Ressuscitació'), ('2', N'2 - Emergència'), ('3', N'3 - Urgència'), ('4', N'4 - Menys urgent'), ('5', N'5 - No urgent');
INSERT INTO TbProcedencia (id, descripcio) VALUES ('PM', N'Propi mitjà'), ('AMB', N'Ambulància'), ('CAP', N'Derivat del CAP'), ('HOS', N'Altre hospital');
INSERT INTO TbEntitatPagadora (id, descripcio) VALUES ('CS', N'CatSalut'), ('MUT', N'Mútua privada'), ('ACC', N'Accident de trànsit'), ('PAR', N'Particular');
INSERT INTO TbDestiAlta (id, descripcio) VALUES ('DOM', N'Domicili'), ('ING', N'Ingrés'), ('TRA', N'Trasllat a un altre hospital'), ('EXI', N'Èxitus'), ('VOL', N'Alta voluntària');
-- Usuari inicial, de tots els grups, contrasenya admin (desada com el seu hash, vegeu Usuari.Xifra): canvieu-la en entrar.
INSERT INTO Usuari (id, nom, cognom1, cognom2, grupProfesional, contrasenya) VALUES ('admin', N'Administrador', N'FensaDex', N'', 3, N'XAc+zSu1L/cw/cQYu2GDw8sUoCY8TsTiwDr+pBKAVww=');
GO

-- NRU del darrer triatge de la urgència.
CREATE FUNCTION dbo.fxGetNRU (@idUrgencia NVARCHAR(10)) RETURNS NVARCHAR(10)
AS
BEGIN
    RETURN (SELECT TOP 1 NRU FROM Triatge WHERE idUrgencia = @idUrgencia ORDER BY dataHora DESC)
END
GO

-- Box del darrer triatge de la urgència.
CREATE FUNCTION dbo.fxGetBox (@idUrgencia NVARCHAR(10)) RETURNS NVARCHAR(100)
AS
BEGIN
    RETURN (SELECT TOP 1 TbBox.descripcio FROM Triatge INNER JOIN TbBox ON Triatge.idBox = TbBox.id WHERE Triatge.idUrgencia = @idUrgencia ORDER BY Triatge.dataHora DESC)
END
GO

-- Edat en anys complerts avui.
CREATE FUNCTION dbo.fxGetEdat (@dataNaixement DATETIME) RETURNS INT
AS
BEGIN
    RETURN (CONVERT(INT, CONVERT(CHAR(8), GETDATE(), 112)) - CONVERT(INT, CONVERT(CHAR(8), @dataNaixement, 112))) / 10000
END
GO

-- Minuts d'espera des de l'inici de la urgència.
CREATE FUNCTION dbo.fxGetTempsEspera (@dataHoraInici DATETIME) RETURNS INT
AS
BEGIN
    RETURN DATEDIFF(MINUTE, @dataHoraInici, GETDATE())
END
GO

-- Número següent de la taula, amb el prefix del tipus. Informa d'una fila afectada quan la taula
-- té numerador.
CREATE PROCEDURE GetNumerador @Tipus NVARCHAR(3), @Taula NVARCHAR(20), @Numero NVARCHAR(10) OUTPUT
AS
BEGIN
    UPDATE Numerador SET darrer = darrer + 1 WHERE taula = @Taula;
    SELECT @Numero = @Tipus + CONVERT(NVARCHAR(7), darrer) FROM Numerador WHERE taula = @Taula;
END
GO
