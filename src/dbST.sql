-- dbST: the tables extraerDatosST writes and reads.
CREATE TABLE datosCAN (Combustible_Total float, EstadoMotor int, FecUltPos datetime, Horas_Motor int, Kms float, Lat nvarchar(20), Lon nvarchar(20), Matricula nvarchar(20), Nivel float, Velocidad float);
CREATE TABLE fallas (Matricula nvarchar(20), CodigoError int, Contador int, Fecha datetime, FMI int, Marca nvarchar(50), MIL int, Modelo nvarchar(50), Protect int, [Stop] int, Warning int);
CREATE TABLE actualizaciones (Matricula nvarchar(20), FecUltPos datetime, ni float, nf float, actualizacion nvarchar(20));
CREATE TABLE MedidoresMalos (Matricula nvarchar(20));
