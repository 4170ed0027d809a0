-- The example's own rows: company 1 (group 1), depot 1, register 1, concentrator 1 with card 1
-- (numbers 6010... to 6019..., 16 digits), whose parameters allow voids (27, 37) and returns (28, 38).
INSERT INTO EmpresaGrupo (EmpId, EmgGrpId) VALUES ('1', 1);
INSERT INTO Caja (EmpId, CajId, CajPPPuerto, CajPPModelo) VALUES ('1', '1', 0, 1);
INSERT INTO Concentrador (ConId, ConNombre) VALUES (1, 'PUNTOS');
INSERT INTO Tarjeta (TarId, ConId, TarNombre) VALUES (1, 1, 'Tarjeta Puntos');
INSERT INTO TarjetaRango (TarId, TarRanDesde, TarRanHasta, TarRanLargo) VALUES (1, '6010', '6019', 16);
INSERT INTO TarjetaParametro (EmpId, DepId, TarId, GrpId, ParTarId, ParTarValor) VALUES
  ('1', '1', 1, 0, 27, 1), ('1', '1', 1, 0, 28, 1), ('1', '1', 1, 0, 37, 1), ('1', '1', 1, 0, 38, 1);
