Option Compare Text

''' <summary>
''' 'Attribute to tag code with info that the piece of code is
''' 'NOT YET IMPLEMENTED
''' </summary>
<Obsolete("Not yet implemented", False)>
Public Class NotYetImplemented : Inherits Attribute
End Class
''' <summary>
''' 'Attribute to tag code with info that the piece of code is 
''' 'NOT HANDLED PROPERLY.
''' 'Needs some serious work and/or thinking out.
''' 'Quick temporary solutions.
''' </summary>
<Obsolete("Not handled properly", False)>
Public Class NotHandledProperly : Inherits Attribute
End Class
''' <summary>
''' 'Attribute to tag code with info that the piece of 
''' 'code should be SUSPECTED and questioned and checked 
''' 'thoroughly.
''' 'Sometimes there is only a hunch that the code may be
''' 'tricky, but is not obviously buggy and requires more
''' 'knowledge to see whether it is actually tricky or not.
''' 'This attribute allows to point out these suspicious parts 
''' 'of code, which anyway should be kept in working shape
''' 'E.g.
''' 'it might work, but only with as long as only certain values go by.
''' 'it might work, but the context must be properly maintained
''' 'during editing (resulting in a higher chance of bug 
''' 'appearing when editing)
''' 'it might fail when something changes elsewhere and 
''' 'reliance on the behavior of that code is not well checked
''' ', etc.
''' </summary>
<Obsolete("Highly suspicious code", False)>
Public Class SuspiciousCode : Inherits Attribute
End Class
