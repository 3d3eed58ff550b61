Imports Xunit

' The tests share one database and the units' data the sign-in reads (a test may close a unit's books
' for a moment), so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
