' The game keeps one global game object (DrawMod.TGame), so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
