' Tests of the Visual Basic parts; each job's test is added with its issue.
