-- Esquema de la base de monitoreo (SQLite). Los servicios de monitoreo escriben las lecturas, los limites y las notificaciones.
-- Fechas como texto 'yyyy-MM-dd HH:mm:ss'.
CREATE TABLE lecturas (
    IdLectura INTEGER PRIMARY KEY AUTOINCREMENT,
    IdLaboratorio INTEGER NOT NULL,
    TipoMonitoreo INTEGER NOT NULL,
    Fecha TEXT NOT NULL,
    TemperaturaReal REAL,
    TemperaturaCorregida REAL,
    HumedadReal REAL,
    HumedadCorregida REAL,
    Presion REAL
);

CREATE TABLE propiedades (
    IdPropiedad INTEGER PRIMARY KEY,
    Descripcion TEXT NOT NULL
);
INSERT INTO propiedades (IdPropiedad, Descripcion) VALUES (1, 'Temperatura'), (2, 'Humedad'), (3, 'Presion');

CREATE TABLE limites_area (
    IdLaboratorio INTEGER NOT NULL,
    IdPropiedad INTEGER NOT NULL REFERENCES propiedades (IdPropiedad),
    LimiteInferior REAL NOT NULL,
    LimiteSuperior REAL NOT NULL,
    PRIMARY KEY (IdLaboratorio, IdPropiedad)
);

CREATE TABLE notificaciones (
    IdNotificacion INTEGER PRIMARY KEY AUTOINCREMENT,
    Usuario TEXT NOT NULL,
    Fecha TEXT NOT NULL,
    Mensaje TEXT NOT NULL
);

CREATE TABLE sesiones (
    Consecutivo INTEGER PRIMARY KEY AUTOINCREMENT,
    Usuario TEXT NOT NULL,
    DireccionIp TEXT,
    NombreHost TEXT,
    Idioma TEXT,
    Estructura TEXT,
    Accion TEXT,
    Mensaje TEXT,
    Fecha TEXT NOT NULL
);
