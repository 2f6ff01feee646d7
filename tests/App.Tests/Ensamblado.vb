Imports Xunit

' The tests share one host, one database and, in process, System.Web's static state: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
