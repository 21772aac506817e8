'' 1-ARGB [A,R,G,B], 2=AHSL [A,H,S,L]

Public Delegate Sub ColorComponentChangedEventHandler(ByVal sender As Object, e As ColorComponentChangedArgs)
