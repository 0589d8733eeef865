' The 007 tests share one process-wide start (Banco.Inicializa), the Shared settings of DBControl and the
' data of the SQL Server stand-in: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
