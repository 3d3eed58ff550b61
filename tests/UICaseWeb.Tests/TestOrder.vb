' The case pages draw a new case's acmNo from actMain when Add is clicked, so test classes adding
' cases on several pages at once would draw the same number: the classes run one after another.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
