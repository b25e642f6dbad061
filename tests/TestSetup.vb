' The game keeps DrawMod.TGame and DrawMod.RandyNumber in shared fields, as the program does, so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
